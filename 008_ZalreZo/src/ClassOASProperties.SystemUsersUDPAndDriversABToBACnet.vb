' Builds the default property definitions behind the configuration screens for system status, UDP
' broadcast and receive, security users, and the Allen-Bradley, AWS IoT, Azure and BACnet drivers.
' Each method is a straight run of calls to the class's BeginTab, EndTab and Add* helpers. The
' public functions then return the shared m_TagProps field. The private driver subs return
' nothing, so their calls take effect only through that shared class state. Most entries carry a
' "Visible," condition built from other property names with &, | and !, using .IsChecked for check
' boxes and enum value names for choices, so renaming a property or enum value means editing every
' condition that names it. Only GetDefaultUsersConfig reads outside data: its Version argument and
' the security group names.
Option Strict On
Imports System.Collections.Generic
Imports System.ComponentModel
Imports BrateRa


Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Lays out one tab per status area, in the order of the calls. Each BeginTab/EndTab pair wraps
    ''' a Label property named after the tab, with empty caption, description and condition.
    ''' BeginTab's id is that name plus "_Tab", and every tab uses the same icon.
    ''' </summary>
    Public Function GetDefaultSystemStatusConfig() As List(Of ClassProperty)
        BeginTab("All_Tab", "All", "appbar.Common.png", "")
        AddStr("All", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("All_Tab")
        BeginTab("Totals_Tab", "Totals", "appbar.Common.png", "")
        AddStr("Totals", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Totals_Tab")
        BeginTab("Status_Tab", "Status", "appbar.Common.png", "")
        AddStr("Status", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Status_Tab")
        BeginTab("License_Tab", "License", "appbar.Common.png", "")
        AddStr("License", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("License_Tab")
        BeginTab("UpdateVersion_Tab", "Version Update", "appbar.Common.png", "")
        AddStr("UpdateVersion", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("UpdateVersion_Tab")
        BeginTab("DefaultFiles_Tab", "Default Files", "appbar.Common.png", "")
        AddStr("DefaultFiles", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("DefaultFiles_Tab")
        BeginTab("SystemLogging_Tab", "System Logging", "appbar.Common.png", "")
        AddStr("SystemLogging", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("SystemLogging_Tab")
        BeginTab("Common_Tab", "Common", "appbar.Common.png", "")
        AddStr("Common", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Common_Tab")
        BeginTab("Time_Tab", "Time", "appbar.Common.png", "")
        AddStr("Time", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Time_Tab")
        BeginTab("OPC_Tab", "OPC", "appbar.Common.png", "")
        AddStr("OPC", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("OPC_Tab")
        BeginTab("Drivers_Tab", "Drivers", "appbar.Common.png", "")
        ' The Drivers tab is the only one with a second entry: a Button property added ahead of
        ' the Drivers label, so it comes first in that tab.
        AddObject("ResetModbusStats", "", "", ClassProperty.ePropInputType.Button, "")
        AddStr("Drivers", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Drivers_Tab")
        BeginTab("DataRoute_Tab", "DataRoute", "appbar.Common.png", "")
        AddStr("DataRoute", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("DataRoute_Tab")
        BeginTab("Alarms_Tab", "Alarms", "appbar.Common.png", "")
        AddStr("Alarms", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Alarms")
        BeginTab("DataAndAlarmLogging_Tab", "Data & Alarm Logging", "appbar.Common.png", "")
        AddStr("DataAndAlarmLogging", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("DataAndAlarmLogging_Tab")
        BeginTab("Network_Tab", "Network", "appbar.Common.png", "")
        AddStr("Network", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Network_Tab")
        BeginTab("Clients_Tab", "Clients", "appbar.Common.png", "")
        AddStr("Clients", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Clients_Tab")
        BeginTab("RetainValues_Tab", "Retain Values", "appbar.Common.png", "")
        AddStr("RetainValues", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("RetainValues_Tab")
        BeginTab("Executions_Tab", "Executions", "appbar.Common.png", "")
        AddStr("Executions", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("Executions_Tab")
        BeginTab("StatisticsFunctions_Tab", "Statistics Functions", "appbar.Common.png", "")
        AddStr("StatisticsFunctions", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("StatisticsFunctions_Tab")
        BeginTab("TimeOnAndCounts_Tab", "Time On and Counts", "appbar.Common.png", "")
        AddStr("TimeOnAndCounts", "", "", ClassProperty.ePropInputType.Label, "")
        EndTab("TimeOnAndCounts_Tab")

        ' Hands back the m_TagProps field itself; nothing in this method clears it beforehand.
        Return m_TagProps
    End Function

    ''' <summary>
    ''' Builds the one-way UDP broadcast settings. Every setting after the first is gated on
    ''' EnableUDPBroadcast.IsChecked, and two add a second term: the adapter address also needs
    ''' BindToNetworkAdapter checked, and the tag list needs UDPSendAllTags unchecked (the ! prefix
    ''' negates).
    ''' </summary>
    Public Function GetDefaultUDPBroadcastConfig() As List(Of ClassProperty)
        AddBool("EnableUDPBroadcast", "Enable UDP Broadcast", "Enables service for broadcasting all Tag Values at the specified frequency.  Values are to be received by any service that has UDP Receive enabled and has the UDP Client Tag Data Source for the Tag Names." & vbCrLf & "Note: This feature is only needed for one way communications to transfer all Tag Values from this service to UDP Client Tags.  Basic, Live Data Cloud, and Forward networking are all enabled by default and do not need this feature.  The UDP Broadcast feature is only needed for networks with communication diodes that only allow one way traffic.", False, "")
        AddBool("BindToNetworkAdapter", "Bind To Network Adapter -->", "Enable the transmission of communications to a specific network adapter using its assigned IP address." & vbCrLf & "Use IPConfig to view the IP Address assigned to the server's network adapter." & vbCrLf & "When disabled the transmit will be sent through the default network adapter.", False, "Visible,EnableUDPBroadcast.IsChecked")
        AddStr("NetworkAdapterIPAddress", "Network Adapter IP Address", "The IP Address assigned to the network adapter to transmit communications through." & vbCrLf & "Use IPConfig to view the IP Address assigned to the server's network adapter.", "", "Visible,EnableUDPBroadcast.IsChecked & BindToNetworkAdapter.IsChecked")
        ' The help text gives the rate in seconds, so the default 0.5 means a broadcast twice a
        ' second.
        AddDouble("UDPBroadcastRate", "Broadcast Rate", "The rate as which all Tag values will be broadcast in seconds.", 0.5, "Visible,EnableUDPBroadcast.IsChecked", "")
        AddObject("ClientIPsAndPorts", "Client IP Addresses", "Specify one or more Client IP Addresses for the services that will receive data.", ClassProperty.ePropInputType.ClientIPandPortList, "Visible,EnableUDPBroadcast.IsChecked")
        ' Defaults to True, which keeps UDPTagsToSend hidden until the user unticks this box.
        AddBool("UDPSendAllTags", "Send All Local Tags", "Send only the Value of every tag in the local service." & vbCrLf & "When disabled only the specified list of tag variables will be sent which can be local or remote tags.", True, "Visible,EnableUDPBroadcast.IsChecked")
        AddStrArr("UDPTagsToSend", "List of Tag Variables to Send", "The list of local or remote tag variables to brodcast to remote receiving nodes.", ClassProperty.ePropInputType.TagVariable, "Visible,!UDPSendAllTags.IsChecked & EnableUDPBroadcast.IsChecked")
        Return m_TagProps
    End Function

    ''' <summary>
    ''' Builds the receiving side of the UDP broadcast. The watchdog rate and port list carry an
    ''' empty condition string, so unlike the broadcast settings they stay visible when Enable UDP
    ''' Receive is off.
    ''' </summary>
    Public Function GetDefaultUDPReceiveConfig() As List(Of ClassProperty)
        AddBool("EnableUDPReceive", "Enable UDP Receive", "Enables service for receiving UDP Broadcasts from broadcasting services.  When enabled set the Tag's Data Source to UDP Client and specify the Tag name of the broadcasting service you want to receive the value from." & vbCrLf & "Note: This feature is only needed for one way communications to transfer all Tag Values from other services to the local Tags with Data Source of UDP Client.  Basic, Live Data Cloud, and Forward networking are all enabled by default and do not need this feature.  The UDP Broadcast feature is only needed for networks with communication diodes that only allow one way traffic.", False, "")
        ' Default 5.0 seconds. Per the help text, a node silent for longer than this puts its UDP
        ' Client tags into bad quality.
        AddDouble("WatchdogRate", "Watchdog Rate", "The amount of time in seconds to wait from a previous receive from a node before setting the Tags with Data Source of UDP Client to bad quality if it does not receive a message.", 5.0, "", "")
        ' One port per broadcasting service, each matching the Client Port Number that broadcaster
        ' set in its UDP Broadcast configuration.
        AddObject("PortNumbers", "Port Numbers", "Port Numbers to monitor.  These port numbers would match the broadcasting service's Client Port Number specified in its UDP Broadcast configuration.  Specify one for each Broadcasting service that will be sending data to this service.", ClassProperty.ePropInputType.PortList, "")
        Return m_TagProps
    End Function

    ''' <summary>
    ''' Builds the security user settings. Security Group depends on Version: 2 or higher gets a
    ''' choice list built from the groups returned by OASSecurity, and lower versions get a
    ''' free-text string.
    ''' </summary>
    Public Function GetDefaultUsersConfig(Version As Integer) As List(Of ClassProperty)
        AddStr("Name", "User Name", "The name used to identify the security user." & vbCrLf & "The name will be used for reference for .NET and REST API programmatic methods and will appear in System Errors if an error occurs.", "")
        ' Uses the Password input type, and the help text marks the field as write only.
        AddStr("Password", "Password", "The security password for the user." & vbCrLf & "This field is write only.", ClassProperty.ePropInputType.Password, "")
        Dim aTagProp As New ClassProperty()
        Dim SecurityGroups() As String = {}
        ' Element 0 of the returned array is treated as a status word, and group names follow from
        ' index 1.
        SecurityGroups = OASSecurity.SecureGetSecurityNames("", "", True)
        Dim TempList As List(Of Object) = New List(Of Object)

        ' The names are used only when the status is "Success" and at least one name follows. Any
        ' other result leaves TempList empty, so DefaultVal stays "" and a Version 2+ list has no
        ' choices. The "Default" group is never offered.
        If SecurityGroups(0) = "Success" AndAlso SecurityGroups.Count > 1 Then
            For idx As Integer = 1 To SecurityGroups.GetLength(0) - 1 Step 1
                If SecurityGroups(idx) <> "Default" Then
                    TempList.Add(SecurityGroups(idx))
                End If
            Next
        End If
        ' The first group left after filtering becomes the default. For example, {"Success",
        ' "Default", "Operators", "Admins"} gives TempList {"Operators", "Admins"} and DefaultVal
        ' "Operators".
        Dim DefaultVal As String = ""
        If TempList.Count > 0 Then
            DefaultVal = TempList(0).ToString
        End If
        If Version >= 2 Then
            Dim SelectedEnum() As String
            ' Three strings per group. With two groups the upper bound is 2 * 3 - 1 = 5, giving
            ' six slots. With none it is -1, which VB treats as an empty array.
            ReDim SelectedEnum(TempList.Count * 3 - 1)
            Dim idx As Integer = 0
            ' Each triple is "0", the group name, then "1" for the default group or "0" otherwise.
            ' The example above yields {"0","Operators","1","0","Admins","0"}. The match is by
            ' value, so a repeated name equal to the default would also be flagged "1".
            For Each SecurityGroup As String In TempList
                SelectedEnum(idx) = "0"
                SelectedEnum(idx + 1) = SecurityGroup
                If SecurityGroup = DefaultVal Then
                    SelectedEnum(idx + 2) = "1"
                Else
                    SelectedEnum(idx + 2) = "0"
                End If
                idx += 3
            Next
            AddEnum("SecurityGroup", "Security Group", "The security group set for the user.", SelectedEnum, "")
        Else
            ' Older versions keep Security Group as a plain string with an empty default, so any
            ' name can be typed.
            AddStr("SecurityGroup", "Security Group", "The security group set for the user.", "")
        End If
        AddStr("Field1", "Field 1", "Custom user field to retain data for user.", "")
        AddStr("Field2", "Field 2", "Custom user field to retain data for user.", "")
        AddStr("Field3", "Field 3", "Custom user field to retain data for user.", "")
        AddStr("Field4", "Field 4", "Custom user field to retain data for user.", "")
        ' This check box only controls whether the MCPApiKey label below shows, through the
        ' condition "ShowMCPApiKey.IsChecked". Renaming either property means editing that
        ' condition.
        AddBool("ShowMCPApiKey", "Show MCP API Key", "Check to reveal the MCP API Key for this user.", False, "")
        AddStr("MCPApiKey", "", "The API key for MCP (Model Context Protocol) authentication." & vbCrLf & "This key is automatically generated based on the user credentials." & vbCrLf & "Use this key in MCP client applications to authenticate as this user.", ClassProperty.ePropInputType.Label, "Visible,ShowMCPApiKey.IsChecked")
        Return m_TagProps
    End Function
    ''' <summary>
    ''' Adds one label naming the three Allen-Bradley driver families, passing the same text as
    ''' caption and default. It shows for any of AB_x_Logix, AB_x_Smart or AB_x_Classic.
    ''' </summary>
    Private Sub GetDefaultDriversABLabelConfig(Version As Integer)
        AddStr("ABLabel", "AB Classic: MicroLogix, SLC 500, and PLC-5" & Chr(13) & Chr(10) & "AB Logix: ControlLogix, CompactLogix, GuardLogix, and Micro800" & Chr(13) & Chr(10) & "AB Smart: ControlLogix, CompactLogix, GuardLogix, and Micro800", "", "AB Classic: MicroLogix, SLC 500, and PLC-5" & Chr(13) & Chr(10) & "AB Logix: ControlLogix, CompactLogix, GuardLogix, and Micro800" & Chr(13) & Chr(10) & "AB Smart: ControlLogix, CompactLogix, GuardLogix, and Micro800", ClassProperty.ePropInputType.Label, "Visible,Driver.AB_x_Logix | Driver.AB_x_Smart | Driver.AB_x_Classic")
    End Sub

    Private Sub GetDefaultDriversABGatewayDescConfig(Version As Integer)
        AddStr("ABGatewayDesc", "", "", "To connect to a device through a Gateway use the following IP Address:" & Chr(13) & Chr(10) & "A - Gateway IP Address" & Chr(13) & Chr(10) & "B - Backplane Number (always 1)" & Chr(13) & Chr(10) & "C - Slot Number of DHRIO (Decimal)" & Chr(13) & Chr(10) & "D - Channel Number of DHRIO (A or B)" & Chr(13) & Chr(10) & "E - Node Address of Remote Device (Octal for DH)" & Chr(13) & Chr(10) & "Example 192.168.1.125,1,2,A,7", ClassProperty.ePropInputType.Label, "Visible,Driver.AB_x_Logix | Driver.AB_x_Classic")
    End Sub

    ''' <summary>
    ''' At most one of these ports shows at a time. Both need the Classic driver; ABDriver.CSP then
    ''' shows the 2222 port and ABDriver.EIP shows the 44818 port. Any other ABDriver value shows
    ''' neither. Detail and Example are chained onto the added property to attach longer help and a
    ''' sample value.
    ''' </summary>
    Private Sub GetDefaultDriversABPortConfig(Version As Integer)
        AddInt("AB_CSP_TCPPortNumber", "CSP Port Number", "TCP port used to reach the PLC over the CSP (Ethernet) protocol.", 2222, ClassProperty.ePropInputType.None, "Visible,Driver.AB_x_Classic & ABDriver.CSP", "").Detail("Match the port the controller or gateway is listening on. Change only if the device is not using the standard CSP port.").Example("2222")
        AddInt("AB_EIP_TCPPortNumber", "EIP Port Number", "TCP port used to reach the PLC over the EtherNet/IP (EIP) protocol.", 44818, ClassProperty.ePropInputType.None, "Visible,Driver.AB_x_Classic & ABDriver.EIP", "").Detail("Match the port the controller or gateway is listening on. Change only if the device is not using the standard EtherNet/IP port.").Example("44818")
    End Sub
    ''' <summary>
    ''' ABDriver defaults to CSP, which in turn makes the CSP port visible. ABDriverDesc repeats the
    ''' enum's help text as a visible label, so a change to the classic types needs editing in both
    ''' strings.
    ''' </summary>
    Private Sub GetDefaultDriversABDriverConfig(Version As Integer)
        AddEnum(Of ABDriverTypes)("ABDriver", "Classic Type", "CSP: Default for PLC5 and SLC5/05 Direct Connections" & Chr(13) & Chr(10) & "EIP: Use for Micrologix 1100 and newer PLC5 and SLC5/05 Direct Connections" & Chr(13) & Chr(10) & "ENI: 1761-NET-ENI connections to PLC5, SLC500 and MicroLogix" & Chr(13) & Chr(10) & "CLG DH: Use for ControlLogix Gateway to PLC5, SLC500, MicroLogix. Also Use for ControlLogix Gatway to PLC5 and SLC5/04 via DH+", ABDriverTypes.CSP, "Visible,Driver.AB_x_Classic")
        AddStr("ABDriverDesc", "", "", "CSP: Default for PLC5 and SLC5/05 Direct Connections" & Chr(13) & Chr(10) & "EIP: Used for Micrologix 1100 and newer PLC5 and SLC5/05 Direct Connections" & Chr(13) & Chr(10) & "ENI: 1761-NET-ENI connections to PLC5, SLC500 and MicroLogix" & Chr(13) & Chr(10) & "CLG DH: Used for ControlLogix Gateway to PLC5, SLC500, MicroLogix. and ControlLogix Gatway to PLC5 and SLC5/04 via DH+", ClassProperty.ePropInputType.Label, "Visible,Driver.AB_x_Classic")
        ' Classic and Logix keep separate processor-type properties with the same caption. They
        ' test different Driver values, so only one of the two can appear.
        AddEnum(Of ABProcessorTypes)("ABClassicProcessorType", "Processor Type", "Processor Type for AB Classic driver.", ABProcessorTypes.PLC5, "Visible,Driver.AB_x_Classic")
        AddEnum(Of ABlogixProcessorTypes)("ABLogixProcessorType", "Processor Type", "Processor Type for AB Logix driver.", ABlogixProcessorTypes.ControlLogix, "Visible,Driver.AB_x_Logix | Driver.AB_x_Smart")
        ' Backplane (default 1) and Slot (default 0) show only for a Logix or Smart driver whose
        ' processor is ControlLogix. The parentheses make the | apply before the &.
        AddInt("Backplane", "Backplane", "Backplane number", 1, ClassProperty.ePropInputType.None, "Visible,(Driver.AB_x_Logix | Driver.AB_x_Smart) & ABLogixProcessorType.ControlLogix", "")
        AddInt("Slot", "CPU Slot", "CPU Slot number", 0, ClassProperty.ePropInputType.None, "Visible,(Driver.AB_x_Logix | Driver.AB_x_Smart) & ABLogixProcessorType.ControlLogix", "")
    End Sub

    ''' <summary>
    ''' The failover port conditions are the primary ones with EnableFailover.IsChecked added in
    ''' front. The failover defaults are the same 2222 and 44818.
    ''' </summary>
    Private Sub GetDefaultDriversABFailoverPortConfig(Version As Integer)
        AddInt("Failover_AB_CSP_TCPPortNumber", "Failover CSP Port Number", "CSP Port Number when in failover mode.", 2222, ClassProperty.ePropInputType.None, "Visible,EnableFailover.IsChecked & Driver.AB_x_Classic & ABDriver.CSP", "")
        AddInt("Failover_AB_EIP_TCPPortNumber", "Failover EIP Port Number", "EIP Port Number when in failover mode.", 44818, ClassProperty.ePropInputType.None, "Visible,EnableFailover.IsChecked & Driver.AB_x_Classic & ABDriver.EIP", "")
    End Sub
    ''' <summary>
    ''' Uses the same rule as Backplane and Slot plus EnableFailover. The condition tests the
    ''' primary ABLogixProcessorType, so the processor choice is shared with the primary connection.
    ''' </summary>
    Private Sub GetDefaultDriversABFailoverBackplaneConfig(Version As Integer)
        AddInt("Failover_Backplane", "Failover Backplane", "Backplane number when in failover mode.", 1, ClassProperty.ePropInputType.None, "Visible,EnableFailover.IsChecked & (Driver.AB_x_Logix | Driver.AB_x_Smart) & ABLogixProcessorType.ControlLogix", "")
        AddInt("Failover_Slot", "Failover CPU Slot", "CPU Slot number when in failover mode.", 0, ClassProperty.ePropInputType.None, "Visible,EnableFailover.IsChecked & (Driver.AB_x_Logix | Driver.AB_x_Smart) & ABLogixProcessorType.ControlLogix", "")
    End Sub

    ''' <summary>
    ''' Default broker port 8883, shown only for the AWS_x_IoT_x_Gateway driver.
    ''' </summary>
    Private Sub GetDefaultDriversAWSIoTConfig(Version As Integer)
        AddInt("AWSBrokerPort", "Broker Port", "Port number for AWS IoT Gateway Broker.", 8883, ClassProperty.ePropInputType.None, "Visible,Driver.AWS_x_IoT_x_Gateway", "")
    End Sub

    ''' <summary>
    ''' The condition string goes in the fourth argument here, with no separate default value
    ''' argument such as the one BACnet_LocalAddress has.
    ''' </summary>
    Private Sub GetDefaultDriversAWSIoTEndPointConfig(Version As Integer)
        AddStr("IoTEndPoint", "IoT End Point", "The IoT End Point for AWS IoT Gateway.", "Visible,Driver.AWS_x_IoT_x_Gateway")
    End Sub

    ''' <summary>
    ''' Failover broker port, default 8883 like the primary, shown only when failover is on for the
    ''' AWS gateway driver.
    ''' </summary>
    Private Sub GetDefaultDriversAWSIoTFailoverConfig(Version As Integer)
        AddInt("Failover_AWSBrokerPort", "Failover Broker Port", "Port number for AWS IoT Gateway Broker when in failover mode.", 8883, ClassProperty.ePropInputType.None, "Visible,EnableFailover.IsChecked & Driver.AWS_x_IoT_x_Gateway", "")
    End Sub

    Private Sub GetDefaultDriversAWSIoTFailoverEndPointConfig(Version As Integer)
        AddStr("Failover_IoTEndPoint", "Failover IoT End Point", "The IoT End Point for AWS IoT Gateway when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.AWS_x_IoT_x_Gateway")
    End Sub

    ''' <summary>
    ''' Azure_Type picks IoT Hub (the default) or Event Hubs. IoT Hub shows Device ID and Connection
    ''' String. Event Hubs adds Schema_Type and Partition Key. With Schema_Type None it shows
    ''' Connection String; otherwise it hides that and shows Event Hub Host, Tenant Id, Client Id,
    ''' Client Secret, Schema Group and Schema GUID. Hub URL and Transport show for either type.
    ''' </summary>
    Private Sub GetDefaultDriversAzureConfig(Version As Integer)
        AddEnum(Of AzureTypes)("Azure_Type", "Type", "Type of Azure interface to publish to.", AzureTypes.IoT_x_Hub, "Visible,Driver.Azure_x_IoT")
        AddEnum(Of SchemaTypes)("Schema_Type", "Schema Type", "Type of Schema to use for Azure Event Hubs.", SchemaTypes.None, "Visible,Driver.Azure_x_IoT & Azure_Type.Event_x_Hubs")
        AddStr("AzureEventHubHost", "Event Hub Host", "Azure Event Hub Host.", "Visible,Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("AzureIoTDeviceID", "Azure IoT Device ID", "The Device ID for Azure IoT Data.", "Visible,Driver.Azure_x_IoT & Azure_Type.IoT_x_Hub")
        ' The | shows the connection string for IoT Hub whatever Schema_Type holds, and for Event
        ' Hubs only while Schema_Type is None.
        AddStr("AzureIoTConnectionString", "Azure IoT Connection", "The Connection String for Azure IoT Data.", "Visible,Driver.Azure_x_IoT & (Schema_Type.None | Azure_Type.IoT_x_Hub)")
        AddStr("AzureIoTHubURL", "Azure IoT Hub", "The url for Azure IoT Hub or Event Hub for Azure Event Hubs.", "Visible,Driver.Azure_x_IoT")
        AddStr("AzurePartitionKey", "Partition Key", "Optionally set partition key to publish to." & vbCrLf & "Leave blank to publish without a partition key.", "Visible,Driver.Azure_x_IoT & Azure_Type.Event_x_Hubs")
        ' Transport defaults to AMQP and is not tied to Azure_Type.
        AddEnum(Of AzureIoTTransportTypes)("AzureIoTTransport", "Azure IoT Transport", "The Transport Type for Azure IoT.", AzureIoTTransportTypes.AMQP, "Visible,Driver.Azure_x_IoT")
        AddStr("AzureTenantId", "Tenant Id", "Azure Tenant Id.", "Visible,Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("AzureClientId", "Client Id", "Azure Client Id.", "Visible,Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("AzureClientSecret", "Client Secret", "Azure Client Secret.", "Visible,Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("AzureSchemaGroup", "Schema Group", "Azure Schema Group.", "Visible,Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("AzureSchemaGUID", "Schema GUID", "Azure Schema GUID.", "Visible,Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
    End Sub

    ''' <summary>
    ''' Failover copies of the Azure fields, each with EnableFailover.IsChecked added. No failover
    ''' Azure_Type or Schema_Type is defined here, so these conditions test the primary ones. The
    ''' failover connection string and hub URL carry no type or schema term, so they show whenever
    ''' failover is on for Azure.
    ''' </summary>
    Private Sub GetDefaultDriversAzureFailoverConfig(Version As Integer)
        AddStr("Failover_AzureEventHubHost", "Failover Event Hub Host", "Azure Event Hub Host when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("Failover_AzureIoTDeviceID", "Failover Azure IoT Device ID", "The Device ID for Azure IoT Data when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT & Azure_Type.IoT_x_Hub")
        AddStr("Failover_AzureIoTConnectionString", "Failover Azure IoT Connection", "The Connection String for Azure IoT Data when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT")
        AddStr("Failover_AzureIoTHubURL", "Failover Azure IoT Hub", "The url for Azure IoT Hub or Event Hub for Azure Event Hubs when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT")
        AddStr("Failover_AzurePartitionKey", "Failover Partition Key", "Optionally set partition key to publish to when in failover mode." & vbCrLf & "Leave blank to publish without a partition key.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT & Azure_Type.Event_x_Hubs")
        AddEnum(Of AzureIoTTransportTypes)("Failover_AzureIoTTransport", "Failover Azure IoT Transport", "The Transport Type for Azure IoT when in failover mode.", AzureIoTTransportTypes.AMQP, "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT")
        AddStr("Failover_AzureTenantId", "Failover Tenant Id", "Azure Tenant Id when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("Failover_AzureClientId", "Failover Client Id", "Azure Client Id when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("Failover_AzureClientSecret", "Failover Client Secret", "Azure Client Secret when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("Failover_AzureSchemaGroup", "Failover Schema Group", "Azure Schema Group when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
        AddStr("Failover_AzureSchemaGUID", "Failover Schema GUID", "Azure Schema GUID when in failover mode.", "Visible,EnableFailover.IsChecked & Driver.Azure_x_IoT & !Schema_Type.None & Azure_Type.Event_x_Hubs")
    End Sub

    ''' <summary>
    ''' BACnet/IP endpoint, discovery, change-of-value and read-batching settings, all shown only
    ''' for Driver.BACnet. The BBMD address and time to live also need BACnet_UseBBMD, and the COV
    ''' lifetime also needs BACnet_EnableCOV.
    ''' </summary>
    Private Sub GetDefaultDriversBACnetConfig(Version As Integer)
        ' The empty default binds all interfaces. Per the help text, on a host with several IPv4
        ' interfaces that leaves the endpoint unable to open.
        AddStr("BACnet_LocalAddress", "Local IP Address", "IPv4 address of the network interface to bind. Leave empty to bind all interfaces. Required on hosts with several IPv4 interfaces (virtual adapters such as Hyper-V, WSL, Docker or VPN count) so WhoIs broadcasts leave on the right network.", "", "Visible,Driver.BACnet").Detail("On a server with several IPv4 interfaces (virtual adapters such as Hyper-V, WSL, Docker or VPN count), enter the address of the interface that is on the BACnet network; WhoIs broadcasts leave through that interface only. Left empty on such a server, the endpoint cannot open (System Errors: Configuration - 002).").Example("192.168.1.20")
        ' 47808 is 0xBAC0. Per the help text, driver interfaces with the same local address and
        ' port share one socket, while another application holding that pair stops the endpoint
        ' opening.
        AddInt("BACnet_LocalPort", "Local UDP Port", "UDP port for BACnet/IP. 47808 (0xBAC0) is the standard. Driver interfaces that use the same local address and port share one socket.", 47808, ClassProperty.ePropInputType.None, "Visible,Driver.BACnet", "").Detail("Keep 47808 unless the BACnet network runs on another port: requests leave from this port and devices answer to it. If another BACnet application on this computer already uses the same address and port, the endpoint cannot open (System Errors: Configuration - 002).")
        AddBool("BACnet_UseBBMD", "Register with BBMD", "Register as a foreign device with a BACnet Broadcast Management Device to reach devices on other IP subnets.", False, "Visible,Driver.BACnet").Detail("WhoIs broadcasts do not cross IP routers. Turn this on when the devices are on another IP subnet; the driver then also sends its WhoIs through the BBMD.")
        AddStr("BACnet_BBMDAddress", "BBMD Address", "Host name or IP address of the BBMD, with an optional :port (default 47808).", "", "Visible,Driver.BACnet & BACnet_UseBBMD.IsChecked").Detail("Usually the BACnet router or building controller that acts as BBMD for the subnet the devices are on.").Example("10.20.0.5:47808")
        ' The help text says re-registration happens at 80 percent of this time, so the default 60
        ' seconds renews every 48 seconds.
        AddInt("BACnet_BBMDTimeToLive", "BBMD Time To Live", "Seconds the foreign-device registration stays valid. The driver re-registers before it expires.", 60, ClassProperty.ePropInputType.None, "Visible,Driver.BACnet & BACnet_UseBBMD.IsChecked", "Seconds").Detail("The driver re-registers at 80 percent of this time, so the registration does not lapse while the driver runs.")
        ' 3600 seconds is one hour. Per the help text the known address stays in use while the
        ' fresh WhoIs is answered.
        AddInt("BACnet_DiscoveryCacheLifetime", "Discovery Cache Lifetime", "Seconds a device address learned from an I-Am is trusted before a fresh WhoIs is sent.", 3600, ClassProperty.ePropInputType.None, "Visible,Driver.BACnet", "Seconds").Detail("The known address keeps being used while the fresh WhoIs is answered, so a shorter lifetime only adds broadcasts. Lower it where devices change IP address often (DHCP).")
        AddBool("BACnet_EnableCOV", "Enable Change of Value", "When enabled, tags marked Use Change of Value subscribe to the device instead of polling.", False, "Visible,Driver.BACnet").Detail("Each tag also needs Use Change of Value. Notifications carry Present Value and Status Flags, so poll other properties. An object whose subscription the device rejects is polled instead.")
        ' Renewal at two thirds of the lifetime means the default 300 seconds renews every 200
        ' seconds, and a 90-second lifetime would renew every 60.
        AddInt("BACnet_COVLifetime", "COV Subscription Lifetime", "Seconds a COV subscription lasts. The driver renews at two thirds of the lifetime.", 300, ClassProperty.ePropInputType.None, "Visible,Driver.BACnet & BACnet_EnableCOV.IsChecked", "Seconds").Detail("A device that restarts forgets its subscriptions, so a shorter lifetime recovers sooner at the cost of more renewals. A device that comes back from offline is subscribed again at once.")
        ' Each object reference carries all properties a tag group needs from that object. With
        ' the default 20, reading 50 objects takes at least three requests (20, 20, 10). A value
        ' of 1 sends one object per request.
        AddInt("BACnet_MaxObjectsPerRead", "Max Objects Per Read", "Upper bound of object references in one ReadPropertyMultiple request. Lower it for devices with small APDU sizes.", 20, ClassProperty.ePropInputType.None, "Visible,Driver.BACnet", "").Detail("All the properties a group of tags needs from one object travel as one object reference. If a device rejects the request and a whole group of tags goes Bad, lower this value; 1 isolates a single bad object.")
    End Sub

End Class
