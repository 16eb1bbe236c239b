' Builds the ordered list of configuration properties for a driver interface, each with a name,
' label, help text, default value, input type and a visibility condition. GetDefaultDriversConfig
' adds the common properties and calls the per-driver helpers in a fixed sequence, and that
' sequence is the order of the returned m_TagProps. Universal Driver Interface (UDI) properties
' are generated from the SDK's parallel lists into m_TempUDIProps. The combined UDI driver
' condition is passed to the MachineName property, and FinalizeUDIProps then appends the held UDI
' properties to the end of m_TagProps. A condition is "Visible," followed by an expression of
' terms such as Driver.<name> and <property>.IsChecked, joined with &, | and parentheses.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports BrateRa
Partial Public Class ClassOASProperties


    ''' <summary>
    ''' Turns every UDI SDK entry into a ClassProperty whose name and visibility are prefixed with
    ''' its driver, storing them in m_TempUDIProps. It returns a condition that is true when any
    ''' listed UDI driver is selected. Example: drivers "A" and "B" give "Visible,Driver.UDI_x_A |
    ''' Driver.UDI_x_B".
    ''' </summary>
    Private Function GetDefaultDriversUDIConfig(ByVal Version As Integer) As String

        ' A fresh list replaces any earlier one, so UDI properties from a previous build are not
        ' carried into this one.
        m_TempUDIProps = New List(Of ClassProperty)

        ' Starts as the bare prefix. Comparing against "Visible," later tells whether any driver
        ' term has been appended yet.
        Dim strUCICondition As String = "Visible,"

        ' The SDK's lists are read by index across many separate calls, so they are held under the
        ' SDK's config lock for the whole loop to keep them aligned.
        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig

            Dim i As Integer, DefaultValueList As String

            For i = 0 To OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList.Count - 1 'There is a config name for each valid driver

                ' The lists are parallel, and index i selects the same entry in the names,
                ' bindings, descriptions, help, types, defaults, input types and units lists.
                DefaultValueList = OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyBindingList.Item(i)

                Try

                    Dim driverPrefix As String = "UDI " & OASUDI.m_UDIDriverSDK.AllDriverUDIDriverNamesList(i)
                    ' Spaces and hyphens are encoded so the driver name can be used as one
                    ' identifier in conditions, e.g. "UDI My-Drv" becomes "UDI_x_My_y_Drv". Driver
                    ' names in the conditions below use the same "_x_" encoding, e.g. AB_x_Logix.
                    driverPrefix = driverPrefix.Replace(" ", "_x_").Replace("-", "_y_")

                    ' Each entry appends its driver term, including entries that share a driver
                    ' name. The term is appended before the property is built, so an entry that
                    ' throws below still adds its term to the returned condition.
                    If strUCICondition <> "Visible," Then
                        strUCICondition = strUCICondition & " | "
                    End If

                    strUCICondition = strUCICondition & "Driver." & driverPrefix

                    ' An empty binding leaves DefaultValueList empty, so the property is visible
                    ' whenever its driver is selected.
                    If DefaultValueList <> "" Then

                        ' Drops the 8-character "Visible," prefix so only the expression remains
                        ' to be rewritten.
                        If DefaultValueList.StartsWith("Visible,") Then
                            DefaultValueList = DefaultValueList.Remove(0, 8)
                        End If

                        ' Spaces are encoded before splitting, so any spaces around | or & end up
                        ' inside the neighbouring terms as "_+_".
                        DefaultValueList = DefaultValueList.Replace(" ", "_+_")

                        ' The binding is treated as OR groups of AND terms; the split does not
                        ' handle nested parentheses.
                        Dim ands() As String = DefaultValueList.Split("|")

                        ' The rewritten expression is appended after the driver term, so it begins
                        ' with " & ".
                        DefaultValueList = " & "

                        Dim auins As String

                        Dim icnt As Integer = 0

                        For Each auins In ands

                            ' Parentheses wrap the OR list only when there are at least two
                            ' groups; the matching close is added after the loop when icnt > 1.
                            If icnt = 0 AndAlso ands.GetLength(0) > 1 Then
                                DefaultValueList = DefaultValueList & "("
                            End If

                            If icnt > 0 Then
                                DefaultValueList = DefaultValueList & " | "
                            End If

                            ' Each AND term is qualified with the driver prefix, so a binding such
                            ' as "Speed.IsChecked|Mode.Auto&Rate.Fast" for driver "X" becomes " &
                            ' (UDI_x_X__Speed.IsChecked | (UDI_x_X__Mode.Auto &
                            ' UDI_x_X__Rate.Fast))".
                            Dim adins() As String = auins.Split("&")

                            Dim adin As String

                            Dim cnt As Integer = 0

                            For Each adin In adins
                                If cnt = 0 AndAlso adins.GetLength(0) > 1 Then
                                    DefaultValueList = DefaultValueList & "("
                                End If

                                If cnt > 0 Then
                                    DefaultValueList = DefaultValueList & " & "
                                End If

                                ' The "__" separator matches the name given to the property itself
                                ' below, so terms refer to properties of the same UDI driver.
                                DefaultValueList = DefaultValueList & driverPrefix & "__" & adin

                                cnt += 1

                            Next

                            ' Closes the AND group opened only when it had more than one term.
                            If cnt > 1 Then
                                DefaultValueList = DefaultValueList & ")"
                            End If

                            icnt += 1

                        Next

                        ' Closes the OR list opened only when there was more than one group.
                        If icnt > 1 Then
                            DefaultValueList = DefaultValueList & ")"
                        End If

                    End If

                    ' The property name is the driver prefix, "__", and the property name encoded
                    ' the same way as the prefix. Its condition combines the driver term with the
                    ' rewritten binding, and the input type is cast from the SDK's list value.
                    m_TempUDIProps.Add(New ClassProperty(driverPrefix & "__" & OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyNamesList(i).replace(" ", "_x_").replace("-", "_y_"), _
                    OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyDescList(i), _
                    OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyHelpList(i), _
                    OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyTypeList(i), _
                    OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyDefaultValuesList(i), CType(OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyInputTypeList(i), ClassProperty.ePropInputType), _
                    "Visible,Driver." & driverPrefix & DefaultValueList, _
                    OASUDI.m_UDIDriverSDK.AllDriverUDIPropertyUnitsList(i)))


                Catch ex As Exception

                End Try

            Next

        End SyncLock

        ' With no UDI entries, a fixed condition of Driver.Modbus & Driver.AB_x_Logix is returned
        ' instead of a bare "Visible,".
        If strUCICondition = "Visible," Then
            strUCICondition = "Visible,Driver.Modbus & Driver.AB_x_Logix"
        End If

        Return strUCICondition

    End Function

    ''' <summary>
    ''' Adds the MachineName string property with default "LocalMachineName", using the caller's UDI
    ''' condition so it appears only for the drivers that condition names.
    ''' </summary>
    Private Sub GetDefaultDriversUDIMachineNameConfig(ByVal Version As Integer, allUDITypesVisibleString As String)

        AddStr("MachineName", "Machine Name", "The unique identifier for the local or remote driver instance.  This is important to set if more than one instance of the driver will be running.  This name will match the MachineName config property of the driver.", "LocalMachineName", allUDITypesVisibleString)

    End Sub

    ''' <summary>
    ''' Moves the held UDI properties onto the end of m_TagProps. Nulling the list makes a repeated
    ''' call do nothing.
    ''' </summary>
    Private Sub FinalizeUDIProps()

        If m_TempUDIProps IsNot Nothing Then
            For Each __prop As ClassProperty In m_TempUDIProps
                m_TagProps.Add(__prop)
            Next
            m_TempUDIProps = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Properties are added in the call order below, and several conditions refer to properties
    ''' such as Driver, EnableByTag, Connection, ModbusType and EnableFailover by name. The shared
    ''' m_TagProps list is returned.
    ''' </summary>
    Public Function GetDefaultDriversConfig(ByVal Version As Integer) As List(Of ClassProperty)

        AddStr("Name", "Driver Interface Name", "The name used to identify the driver interface." & vbCrLf & _
        "This name is used to reference a Tag Driver Interface property to the Driver Interface", "")

        ' Enable and EnableTag use opposite conditions on EnableByTag, so exactly one of them is
        ' shown at a time.
        AddBool("Enable", "Enable", "Enable communications to device.", True, "Visible,!EnableByTag.IsChecked")

        AddBool("EnableByTag", "Enable by Tag -->", "Enable communications to device with a Boolean tag.", False, "")
        ' The tag picker input type lets the user choose the Boolean tag instead of typing it.
        AddStr("EnableTag", "", "The Boolean Tag that will enable the driver with a value of true and disable with a value of false.", ClassProperty.ePropInputType.UserEditTagPicker, "Visible,EnableByTag.IsChecked")
        AddBool("GoodQualityWhenDisabled", "Good Quality When Disabled", "When set to true all tags defined to the driver will go to good quality and the value can forced with a write to the tag when the driver Enable property is set to false." & vbCrLf & _
        "When set to false all tags defined to the driver will go to bad quality when the driver Enable property is set to false.", False, "")

        ' The Driver enum defaults to "Modbus", and its selected value is what every Driver.<name>
        ' term in the conditions tests.
        AddEnum("Driver", "Driver", "The communication protocol this driver interface uses to reach a device, broker, or service. Tags then draw their values from this driver by selecting it as their Driver Interface.", CreateDelayedEnumProp("Driver", FENREVELDrivers.localGetDriverInterfaceTypesProcess(2), "Modbus").PropValue,
                "").Detail("Modbus: Modbus master communications for Modbus TCP, Modbus RTU, and Modbus ASCII over Ethernet or serial." & vbCrLf & _
        "AB Classic: Allen-Bradley MicroLogix, SLC 500, and PLC-5." & vbCrLf & _
        "AB Logix: Allen-Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800." & vbCrLf & _
        "AB Smart: Allen-Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800 with self-adapting optimization for invalid addresses." & vbCrLf & _
        "Siemens: Siemens S7-200, S7-300, S7-400, S7-1200, and S7-1500." & vbCrLf & _
        "OPC UA: Connect as a client to an OPC UA server." & vbCrLf & _
        "MQTT: Publish and subscribe to an MQTT broker." & vbCrLf & _
        "Sparkplug B: Sparkplug B edge nodes and devices over an MQTT broker." & vbCrLf & _
        "Kafka: Produce and consume with Apache Kafka clusters." & vbCrLf & _
        "MTConnect: Read from MTConnect agents for CNC and manufacturing equipment." & vbCrLf & _
        "SNMP: Poll and write network devices - switches, routers, UPS and PDU cards, printers - over SNMP v1, v2c or v3." & vbCrLf & _
        "oBIX: Read, write and import alarms from oBIX servers such as Niagara stations, over REST or WebSocket." & vbCrLf & _
        "BACnet: BACnet/IP building automation devices over UDP, with device discovery and Change of Value." & vbCrLf & _
        "Database: Read and write values from database tables and records." & vbCrLf & _
        "Azure IoT: Microsoft Azure IoT Hub." & vbCrLf & _
        "AWS IoT Gateway: Amazon Web Services IoT Gateway." & vbCrLf & _
        "CANBus: CAN bus interface over a serial connection." & vbCrLf & _
        "Any Universal Driver Interface (UDI) drivers you have installed also appear in this list.").Doc("drivers")

        'AB Classic driver
        GetDefaultDriversABLabelConfig(Version)

        'Modbus
        GetDefaultDriversModbusConnectionConfig(Version)

        'CAN and MTConnect and BaCnet
        GetDefaultDriversSerialConfig(Version)

        ' Simulate is offered only for the drivers named in this condition.
        AddBool("Simulate", "Simulate", "Disable communications for driver and set all value updates to static with good quality.", False, _
            "Visible,Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.MQTT | Driver.Kafka | Driver.Snowflake | Driver.AWS_x_IoT_x_Gateway")

        'TCP
        '************************************************
        AddStr("IPAddress", "IP Address", "Network address of the device or broker this driver connects to.", _
        "Visible,(Driver.Modbus & Connection.Ethernet) | Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.Siemens | Driver.MQTT | Driver.SNMP").Detail("Enter an IP address or host name reachable from this engine.").Example("192.168.1.10")

        'Sparkplug B Driver
        GetDefaultDriversSparkplugBHostConfig(Version)

        'AB Logix Gateway()
        GetDefaultDriversABGatewayDescConfig(Version)

        'AWS IoT Gateway
        GetDefaultDriversAWSIoTConfig(Version)

        GetDefaultDriversModbusTCPPortConfig(Version)

        GetDefaultDriversMQTTPortConfig(Version)

        'AB Logix (EIP)
        GetDefaultDriversABPortConfig(Version)

        'Siemens driver
        GetDefaultDriversSiemensConfig(Version)

        GetDefaultDriversABDriverConfig(Version)

        GetDefaultDriversSiemensRackSlotConfig(Version)

        ' Timeout, TransactionTimeout and ConnectionTimeout each name a different set of drivers,
        ' so a driver may show one, two or none of them.
        AddInt("Timeout", "Timeout", "Timeout in milliseconds to wait for each reply from the device or server.", 1000, ClassProperty.ePropInputType.UserEdit, _
        "Visible,Driver.Modbus | Driver.CANBus | Driver.MTConnect | Driver.oBIX | Driver.BACnet", "Milliseconds")

        AddInt("TransactionTimeout", "Transaction Timeout", "The transaction timeout in milliseconds", 1000, ClassProperty.ePropInputType.UserEdit, _
        "Visible,Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.Siemens", "Milliseconds")

        AddInt("ConnectionTimeout", "Connection Timeout", "The connection timeout in milliseconds", 2500, ClassProperty.ePropInputType.UserEdit, _
        "Visible,Driver.Modbus | Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.Siemens | Driver.oBIX", "Milliseconds")

        AddInt("NumberOfRetries", "Number of Retries", "The number of retries when a communication error occurs.", 3, ClassProperty.ePropInputType.UserEdit, _
        "Visible,Driver.Modbus | Driver.CANBus | Driver.SNMP | Driver.oBIX | Driver.BACnet", "")

        'Modbus Advanced Driver Config
        GetDefaultDriversModbusAdvancedConfig(Version)

        'Kafka
        GetDefaultDriversKafkaConfig(Version)

        'Snowflake
        GetDefaultDriversSnowflakeConfig(Version)

        'MQTT
        GetDefaultDriversMQTTConfig(Version)

        'Azure IoT Hub
        GetDefaultDriversAzureConfig(Version)

        'Amazon Web Services
        GetDefaultDriversAWSIoTEndPointConfig(Version)

        'OPCUA Client

        GetDefaultDriversOPCUAConfig(Version)

        'Modbus
        GetDefaultDriversModbusOfflineConfig(Version)

        'OASPLC
        GetDefaultDriversPLCOfflineConfig(Version)

        ' The value is in seconds, unlike the millisecond timeouts above.
        AddInt("CheckToReturnToOnlineRate", "Return to Online", "The frequency in seconds to check for good communications when the interface is taken offline.", 60, ClassProperty.ePropInputType.UserEdit, _
        "Visible,Driver.Modbus | Driver.CANBus | Driver.MTConnect | Driver.AB_x_Logix | Driver.AB_x_Classic | Driver.Siemens | Driver.MQTT | Driver.Sparkplug_x_B | Driver.Kafka | Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.OPC_x_UA | Driver.SNMP | Driver.oBIX | Driver.BACnet", "Seconds")

        GetDefaultDriversOPCUADefaultNamespaceConfig(Version)

        'MTConnect
        GetDefaultDriversMTConnectConfig(Version)

        'SNMP
        GetDefaultDriversSNMPConfig(Version)

        ' Bacnet
        GetDefaultDriversBACnetConfig(Version)

        'oBIX
        GetDefaultDriversoBIXConfig(Version)

        'Database
        Call GetDefaultDriversDatabaseConfig(Version)

        ' Must run before the MachineName property is added, because it produces the condition
        ' that property uses. Its properties stay in m_TempUDIProps until FinalizeUDIProps.
        Dim allUDITypesVisibleString As String = GetDefaultDriversUDIConfig(Version)

        GetDefaultDriversUDIMachineNameConfig(Version, allUDITypesVisibleString)

        'PLCWrite
        GetDefaultDriversPLCWriteConfig(Version)

        ' The help text includes the OEM engine service name, which is read from OEMSettings when
        ' the property is built.
        AddBool("EnableStoreAndForward", "Enable Store and Forward", "Enable data buffering when communication failure occurs.  Values will be stored to directory specified under Configure-Options-Store and Forward." & vbCrLf &
                "To buffer data from remote " & OEMSettings.OEM_Engine_Service & " enable Buffer for Remote IoT Publish under Configure-Options-Store and Forward on each remote data source system.", False, "Visible,Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka | Driver.Snowflake")

        ' Shown only when store and forward is checked and one of the four listed drivers is
        ' selected; Snowflake is not among them.
        AddBool("LastInFirstOut", "Last In First Out", "Process buffered data as latest in first out." & vbCrLf &
               "To use this feature Store Buffer to Disk must be enabled, found under Configure-Options-Store and Forward.", False, "Visible,(Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.MQTT | Driver.Kafka) & EnableStoreAndForward.IsChecked")

        ' The failover properties that follow refer to EnableFailover.IsChecked, so this property
        ' must be added before them.
        AddBool("EnableFailover", "Enable Failover", "Enable fail over to backup connection when primary interface fails.", False, "Visible,(Driver.Modbus & ModbusType.Master) | Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.Siemens | Driver.MQTT | Driver.Sparkplug_x_B | Driver.Kafka | Driver.Azure_x_IoT | Driver.AWS_x_IoT_x_Gateway | Driver.CANBus | Driver.OPC_x_UA | Driver.MTConnect | Driver.SNMP | Driver.oBIX")

        'Serial Port Config
        GetDefaultDriversSerialFailoverConfig(Version)

        'TCP
        AddStr("Failover_IPAddress", "Failover IP Address", "IP Address when in failover mode.", "Visible,EnableFailover.IsChecked & ((Driver.Modbus & Connection.Ethernet & ModbusType.Master) | Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic | Driver.Siemens | Driver.MQTT | Driver.SNMP)")

        'Sparkplug B Driver
        GetDefaultDriversSparkplugBFailoverHostConfig(Version)

        'AWS IoT Gateway
        GetDefaultDriversAWSIoTFailoverConfig(Version)

        GetDefaultDriversModbusFailoverTCPPortConfig(Version)

        GetDefaultDriversMQTTFailoverPortConfig(Version)

        'AB Logix (EIP)
        GetDefaultDriversABFailoverPortConfig(Version)

        'AB Logix Backplane
        GetDefaultDriversABFailoverBackplaneConfig(Version)

        'Siemens Port Config
        GetDefaultDriversSiemensFailoverConfig(Version)

        'Kafka
        GetDefaultDriversKafkaFailoverConfig(Version)

        'Snowflake
        GetDefaultDriversSnowflakeFailoverConfig(Version)

        'MQTT
        GetDefaultDriversMQTTFailoverConfig(Version)

        'Azure IoT Hub
        GetDefaultDriversAzureFailoverConfig(Version)

        'Amazon Web Services
        GetDefaultDriversAWSIoTFailoverEndPointConfig(Version)

        'OPCUA Client
        GetDefaultDriversOPCUAFailoverConfig(Version)

        'MTConnect
        GetDefaultDriversMTConnectFailoverConfig(Version)

        'oBIX
        GetDefaultDriversoBIXFailoverConfig(Version)

        'SparkplugB
        GetDefaultDriversSparkplugBConfig(Version)

        'Publish
        GetDefaultDriversPublishConfig(Version)

        'CommStatus
        GetDefaultDriversCommStatusConfig(Version)

        'FailoverStatus
        GetDefaultDriversFailoverStatusConfig(Version)

        ' Runs last, so UDI properties follow every other property, including the publish and
        ' status groups.
        FinalizeUDIProps()

        ' Returns the same m_TagProps list that the Add helpers and FinalizeUDIProps filled.
        Return m_TagProps

    End Function

End Class
