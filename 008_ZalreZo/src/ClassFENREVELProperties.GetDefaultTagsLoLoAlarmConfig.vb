' Builds the property definitions for a tag's Low Low alarm limit inside one tab, each entry
' carrying a LoLo_ name, a caption, help text, a default and a condition string that starts with
' Visible, and refers to other LoLo_ entries. The enum LoLo_ParameterSource drives most of those
' conditions: each source-specific block (file, time, system, database, Modbus, AB_x_ sources,
' Siemens, CANBus, SNMP, Kafka, Sparkplug_x_B, MQTT, AWS_x_IoT_x_Gateway, OPC, OPC_x_UA,
' simulation) is keyed on one or a few of its members. Partway through, the method reads the
' parallel lists of OASUDI.m_UDIDriverSDK under a lock and turns each driver-supplied property
' into a ClassProperty whose own condition is rewritten into the LoLo_ namespace and joined to a
' source test. The calls run in one fixed sequence bracketed by BeginTab and EndTab, and the
' alarm-behaviour entries (deadband, disable windows, alarm text, grouping, trending, bad-quality
' handling, time on and counts) follow the source blocks.
Imports BrateRa

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Registers the Low Low entries in one fixed order; conditions may name entries added later in
    ''' the method, as the polling rate does with LoLo_DriverInterfaceEnableDeviceRead, so it is the
    ''' names in the condition strings, not the call order, that link entries together.
    ''' </summary>
    Private Sub GetDefaultTagsLoLoAlarmConfig(ByVal versionNumber As Integer)

        ' Opens the tab that every following call fills; the matching EndTab at the bottom closes
        ' it with the same Low Low caption, so any new entry for this limit must be added between
        ' the two calls.
        BeginTab("TabLoLo", "Low Low", "appbar.Alarm.png", "")

        ' Fixed on/off switch for the limit; its condition hides it whenever
        ' LoLo_AlarmEnableWithTag is checked, so the UI shows either this checkbox or the
        ' tag-driven pair below, never both at once.
        AddBool("LoLo_AlarmEnable", "Enable Alarm -->", "Each Tag has a Low Low Limit Parameter which acts as the Tag's Low Low Alarm Limit for evaluating alarm conditions from the Value Parameter.  If the value of the Value Parameter exceeds the Low Low Limit the Tag is considered to be in a Low Low alarm condition.  A license of .NET Alarm or Web Alarm is required for this the alarm limit to execute.", False, "Visible,!LoLo_AlarmEnableWithTag.IsChecked")
        ' No condition, so it always shows; checking it reveals LoLo_AlarmEnableTag and
        ' LoLo_AlarmEnableWithTagOnFalse and hides the fixed switch above.
        AddBool("LoLo_AlarmEnableWithTag", "Enable with Tag -->", "When enabled a Boolean Tag defined controls if the alarm limit is enabled.", False, "")
        ' This AddStr overload takes an input type in place of a default string; UDTTag marks the
        ' value as a tag reference, and it shows only while the enable-with-tag box is checked.
        AddStr("LoLo_AlarmEnableTag", "", "Tag that will control when the alarm limit is enabled.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_AlarmEnableWithTag.IsChecked")
        ' Inverts the sense of the enabling tag: with the default False the limit follows the tag
        ' being true, and checking this makes a false tag value enable it instead.
        AddBool("LoLo_AlarmEnableWithTagOnFalse", "Enable On False", "Alarm will be enabled when tag value is false instead of true.", False, "Visible,LoLo_AlarmEnableWithTag.IsChecked")
        ' Latching has no visibility condition, so it stays available whatever the data source or
        ' the enable mode.
        AddBool("LoLo_LatchEnable", "Enable Latch", "When Latch Enable is set to true each alarm instance will latch in the active state and will only return to normal when LowLowAlarmLatchReset is set to true after the alarm has returned to normal.", False, "")
        ' Untyped AddEnum with default "Value"; later conditions test its selection as
        ' LoLo_ParameterSource.<member>. Multiword members appear in conditions with _x_ where the
        ' help text has a space, so AB Logix is tested as AB_x_Logix and UDP Client Tag as
        ' UDP_x_Client_x_Tag. Adding a source means adding conditions for its own fields and
        ' deciding which of the negated exclusion lists below must gain it.
        AddEnum("LoLo_ParameterSource", "Alarm Limit Source -->", "The source of where the value for the limit will come from. The Data Source can be set to one of the following types:" & vbCrLf &
            "Value: Fixed value that can be set in configuration or from any client." & vbCrLf &
            "AB Classic: Communications to Allen Bradley MicroLogix, SLC 500, and PLC-5." & vbCrLf &
            "AB Logix: Communications to Allen Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800." & vbCrLf &
            "AB Smart: Communications to Allen Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800 with self-adapting optimization for invalid addresses." & vbCrLf &
            "AWS IoT Gateway: Amazon Web Services IoT Gateway." & vbCrLf &
            "Azure IoT: Azure IoT Data Hub." & vbCrLf &
            "Calculation: Math equation with multiple tag parameters as a data source. The result is read only and cannot be written to. View the following video to see how to define a Calculation." & vbCrLf &
            "CanBus: CanBus interface" & vbCrLf &
            "Database: Read and update database individual column of record in table field name and where statement to specify which record." & vbCrLf &
            "File: A Binary, Text, or XML file." & vbCrLf &
            "Kafka: Communications to Kafka clusters." & vbCrLf &
            "Modbus: Modbus master communications for Modbus TCP, Modbus RTU, and Modbus ASCII all supported on both Ethernet and Serial interfaces." & vbCrLf &
            "MQTT: Communications to MQTT brokers to send and receive data to MQTT devices and software." & vbCrLf &
            "OPC: Value from Classic DA 2.XX or 3.0 OPC Server." & vbCrLf &
            "OPC UA: OPC UA Server." & vbCrLf &
            "Siemens: Communications to Siemens S7-200, S7-300, S7-400, S7-1200, and S7-1500." & vbCrLf &
            "Simulation: Dynamic simulation of data." & vbCrLf &
            "SNMP: Poll and write network devices - switches, UPS and PDU cards, printers - over SNMP v1, v2c or v3." & vbCrLf &
            "Sparkplug B: Communications to Sparkplug B MQTT brokers to send and receive data to Sparkplug B devices and software." & vbCrLf &
            "Tag: Value is from another tag parameter from the same service or remote service. The result is read only and cannot be written to." & vbCrLf &
            "Time: Date and time from the CPU clock." & vbCrLf &
            "UDP Client Tag: Tag from a remote service with the UDP Broadcast feature enabled." & vbCrLf &
            "Universal Driver Interfaces will also appear here in the Data Source property", "Value", "")
        ' Input type Label with default text Uncertain and no condition, so this quality line
        ' shows under every data source rather than being tied to one.
        AddStr("LoLo_DataQuality", "Quality", "The data quality Of the alarm limit value." & vbCrLf & "This status only updates when you first select the Tag." & vbCrLf & "To refresh click on another Tag then back to this one.", "Uncertain", ClassProperty.ePropInputType.Label, "")
        ' The directory is read from FENREVELSystem.configFilesDir when this method runs, so the
        ' help text shows the directory in effect at that moment.
        AddEnum(Of ClassFENREVELProperties.DataSourcesFile)("LoLo_ParameterSourceFile", "File Type", "Select the file type When the Data Source is set to File" & vbCrLf &
            "FileBinary: Reads value from binary file with the file name of the full tag path And parameter name And extension .bin located in the directory " & FENREVELSystem.configFilesDir & ". When value is written to Tag the file will be updated with New value." & vbCrLf &
            "FileText: Reads value from text file with the file name of the full tag path And parameter name And extension .txt located in the directory " & FENREVELSystem.configFilesDir & ". When value is written to Tag the file will be updated with New value." & vbCrLf &
            "FileXML: Reads value from xml file With the file name Of the full tag path And parameter name And extension .xml located In the directory " & FENREVELSystem.configFilesDir & ". When value is written To Tag the file will be updated With New value.", ClassFENREVELProperties.DataSourcesFile.Text, "Visible,LoLo_ParameterSource.File")
        ' Generic AddEnum takes its choices from DataSourcesTime with default
        ' Date_x_Time_x_String; the chained Detail call receives the longer per-member list while
        ' the short sentence stays as the main help. Shown only for the Time source.
        AddEnum(Of ClassFENREVELProperties.DataSourcesTime)("LoLo_ParameterSourceTime", "Time Type", "The date/time value to read when the Data Source is Time. All Time values are read-only.", ClassFENREVELProperties.DataSourcesTime.Date_x_Time_x_String, "Visible,LoLo_ParameterSource.Time").Detail("Select the Date And time type When the Data Source is set to Time" & vbCrLf &
            "Year: The current year as an Integer. Value is read only." & vbCrLf &
            "Month: The current month as an Integer. Value is read only." & vbCrLf &
            "Day: The current day as an Integer. Value is read only." & vbCrLf &
            "Hour: The current hour as an Integer. Value is read only." & vbCrLf &
            "Minute: The current minute as an Integer. Value is read only." & vbCrLf &
            "Second: The current second as an Integer. Value is read only." & vbCrLf &
            "Seconds Today: The total number of seconds elapsed in the current day as an Integer. Value is read only." & vbCrLf &
            "Weekday: The current weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday." & vbCrLf &
            "Weekday Name: The current weekday as a String. Value is read only." & vbCrLf &
            "Date Time String: The current date And time as a String. Value is read only." & vbCrLf &
            "UTC Year: The current Universal Time Code year as an Integer. Value is read only." & vbCrLf &
            "UTC Month: The current Universal Time Code month as an Integer. Value is read only." & vbCrLf &
            "UTC Day: The current Universal Time Code day as an Integer. Value is read only." & vbCrLf &
            "UTC Hour: The current Universal Time Code hour as an Integer. Value is read only." & vbCrLf &
            "UTC Minute: The current Universal Time Code minute as an Integer. Value is read only." & vbCrLf &
            "UTC Second: The current Universal Time Code second as an Integer. Value is read only." & vbCrLf &
            "UTC Seconds Today: The total number of seconds elapsed in the current Universal Time Code day as an Integer. Value is read only." & vbCrLf &
            "UTC Weekday: The current Universal Time Code weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday." & vbCrLf &
            "UTC Weekday Name: The current Universal Time Code weekday as a String. Value is read only." & vbCrLf &
            "UTC Date Time String: The current Universal Time Code Date And time As a String. Value is read only.")
        ' Default CPU_x_Percent; four of its members are disk counters, and only those four make
        ' the drive picker on the next line visible.
        AddEnum(Of ClassFENREVELProperties.DataSourcesSystem)("LoLo_ParameterSourceSystem", "System Counter", "Select which system performance counter feeds this parameter when the Data Source is set to System. All System counters are read only; disk counters require a Drive selection.", ClassFENREVELProperties.DataSourcesSystem.CPU_x_Percent, "Visible,LoLo_ParameterSource.System")
        ' Visible only when the System source and one of the four disk counters are both selected;
        ' the parentheses group the OR so the AND with the source applies to all four. Example:
        ' System with Disk_x_Free_x_Bytes shows it, System with CPU_x_Percent hides it. Default
        ' DriveC.
        AddEnum(Of ClassParameterSystemTag.SystemDriveTypes)("LoLo_SystemDrive", "Drive", "Select the drive for the disk counter. Windows maps Drive C..Z to letters C:..Z:; Linux maps them in order to detected fixed mounts (see startup log).", ClassParameterSystemTag.SystemDriveTypes.DriveC, "Visible,LoLo_ParameterSource.System & (LoLo_ParameterSourceSystem.Disk_x_Free_x_Percent | LoLo_ParameterSourceSystem.Disk_x_Free_x_Bytes | LoLo_ParameterSourceSystem.Disk_x_Total_x_Bytes | LoLo_ParameterSourceSystem.Disk_x_Used_x_Percent)")

        ' Label only, shown for Azure_x_IoT; that member also appears in the exclusion lists of
        ' most driver-interface entries further down, so no polling or device-read settings show
        ' for it.
        AddStr("LoLo_AzureLabel", "Azure IoT can only be set as a destination." & vbCrLf & "See: https://docs.vendor.example/getting-started/getting-started-azure-iot-data-hub/", "", "Azure IoT can only be set as a destination." & vbCrLf & "See: https://docs.vendor.example/getting-started/getting-started-azure-iot-data-hub/", ClassProperty.ePropInputType.Label, "Visible,LoLo_ParameterSource.Azure_x_IoT")

        ' Default Nothing and no fixed choices here; visible for every source except the nine
        ' listed, which are configured through built-in fields instead (Value, Calculation,
        ' Simulation, File, OPC, Tag, Time, System, UDP_x_Client_x_Tag). Every other source,
        ' including the SDK drivers added below, shows this picker.
        AddEnum("LoLo_DriverInterface", "Select Driver Interface", "Select the defined Driver Interface For the Data Source selected.", Nothing, "Visible,!LoLo_ParameterSource.Value & !LoLo_ParameterSource.Calculation & !LoLo_ParameterSource.Simulation & !LoLo_ParameterSource.File & !LoLo_ParameterSource.OPC & !LoLo_ParameterSource.Tag & !LoLo_ParameterSource.Time & !LoLo_ParameterSource.System & !LoLo_ParameterSource.UDP_x_Client_x_Tag")

        ' The SDK exposes parallel lists indexed alike: entry Index of the driver-names list pairs
        ' with entry Index of the binding, property name, description, help, type, default, input
        ' type and units lists. Holding the lock on m_AllDriversConfig for the whole loop keeps
        ' them read as one set, provided other code that changes them locks the same object.
        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
            ' The loop bound comes from the driver-names list alone, so every other list must hold
            ' at least as many entries or the indexing throws; an empty names list adds no driver
            ' properties at all.
            For Index As Integer = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList.Count - 1
                ' The binding is the driver's own visibility condition written in terms of its own
                ' property names; the block below rewrites it into the LoLo_ namespace so it can
                ' be appended to the source test.
                Dim enableResult As String = CStr(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyBindingList(Index))

                ' An empty binding skips the rewrite and leaves enableResult empty, so that
                ' property's condition is the driver's ParameterSource member alone.
                If enableResult <> "" Then
                    ' The binding may carry the same Visible, prefix used by the conditions in
                    ' this file; Remove(0, 8) drops exactly those eight characters so only the
                    ' expression is left.
                    If enableResult.StartsWith("Visible,") = True Then
                        enableResult = enableResult.Remove(0, 8)
                    End If
                    ' Spaces become _+_ before splitting, so the pieces are bare terms only when
                    ' operators have no spaces around them: A|B splits into A and B, while A | B
                    ' yields A_+_ and _+_B.
                    enableResult = enableResult.Replace(" ", "_+_")

                    ' Top-level split on |: each piece is one alternative, and & binds tighter
                    ' because each alternative is split on & separately inside the loop.
                    Dim OredStr As String() = enableResult.Split("|")

                    ' The original text now lives in OredStr, so the variable is reused as the
                    ' output buffer, starting with the AND that will join the rewritten expression
                    ' to the source test.
                    enableResult = " & "
                    Dim Index1 As Integer = 0
                    For Each ored As String In OredStr
                        ' An opening parenthesis is added only when there are two or more
                        ' alternatives, so a lone alternative is left unwrapped.
                        If Index1 = 0 AndAlso OredStr.GetLength(0) > 1 Then enableResult += "("
                        If Index1 > 0 Then enableResult += " | "
                        ' Worked example with driver name Drv and binding
                        ' Visible,Mode.TCP|Mode.UDP&Secure.IsChecked: the first alternative yields
                        ' LoLo_Drv__Mode.TCP, the second yields (LoLo_Drv__Mode.UDP &
                        ' LoLo_Drv__Secure.IsChecked), and the finished buffer is " &
                        ' (LoLo_Drv__Mode.TCP | (LoLo_Drv__Mode.UDP &
                        ' LoLo_Drv__Secure.IsChecked))".
                        Dim AndedStr As String() = ored.Split("&")
                        Dim andedItem As String
                        Dim Index2 As Integer = 0
                        For Each andedItem In AndedStr
                            ' Same rule one level down: parentheses around the conjuncts only when
                            ' the alternative has two or more of them.
                            If Index2 = 0 AndAlso AndedStr.GetLength(0) > 1 Then enableResult += "("
                            If Index2 > 0 Then enableResult += " & "
                            ' Each term gets LoLo_, the driver name and a double underscore, while
                            ' the property itself is named LoLo_ plus the SDK's property name, so
                            ' rewritten terms match property names built on this path only when
                            ' the SDK's property names already begin with the driver name and __.
                            enableResult += "LoLo_" & CStr(OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(Index)) & "__" & andedItem
                            Index2 += 1
                        Next
                        ' Closes the conjunct group; the Index2 > 1 test mirrors the length > 1
                        ' test that opened it, so each opening parenthesis has its closing one.
                        If Index2 > 1 Then enableResult += ")"
                        Index1 += 1
                    Next
                    ' Closes the outer group under the same count rule, keeping parentheses
                    ' balanced for one, two or more alternatives.
                    If Index1 > 1 Then enableResult += ")"
                End If

                ' Built directly rather than through an Add helper because every field comes from
                ' the SDK lists. The condition is Visible,LoLo_ParameterSource.<driver name>
                ' followed by the rewritten binding, so each driver's properties appear only when
                ' that driver is the selected source; with an empty binding it is the source test
                ' alone.
                Dim Prop As New ClassProperty("LoLo_" & CStr(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(Index)), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDescList(Index), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyHelpList(Index), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyTypeList(Index), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(Index), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyInputTypeList(Index), "Visible,LoLo_ParameterSource." & CStr(OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(Index)) & enableResult, OASUDI.m_UDIDriverSDK.AllTagUDIPropertyUnitsList(Index))

                ' Appended to m_TagProps while the lock is still held, one per list index, in SDK
                ' list order.
                m_TagProps.Add(Prop)
            Next
        End SyncLock

        ' Shown only for UDP_x_Client_x_Tag; UDTTag input marks it as a tag selection rather than
        ' free text.
        AddStr("LoLo_UDPClientItem", "Tag", "The Tag In the broadcasting service To receive the value When Using one way UDP Broadcast feature.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_ParameterSource.UDP_x_Client_x_Tag")

        ' The help text concatenates OEMSettings.OEM_Help_Web_Page when this method runs, so the
        ' message reflects the OEM setting in effect at that moment.
        AddStr("LoLo_Calculation", "Calculation", "Edit the logic equation When the Data Source is set to Calculation.  See " & OEMSettings.OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", ClassProperty.ePropInputType.Calculation, "Visible,LoLo_ParameterSource.Calculation")
        ' Tag and OPC sources each get a single item field here; both are in the exclusion lists
        ' of the driver-interface entries, so their item is configured through these fields and
        ' not through a driver interface.
        AddStr("LoLo_TagClientItem", "Tag", "Specify a local or remote Tag To receive the value from when the Data Source is set to Tag.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_ParameterSource.Tag")
        AddStr("LoLo_OPCItem", "OPC Item", "Set the OPC Item from a classic OPC DA Server.", ClassProperty.ePropInputType.OPCItem, "Visible,LoLo_ParameterSource.OPC")
        ' Database block: every entry keys on LoLo_ParameterSource.Database, and each of table
        ' name, where string and order-by string has a checkbox plus a tag field.
        AddStr("LoLo_TableName", "Table or View", "The Table Name or View to use when Data Source is set to Database.", "", "Visible,LoLo_ParameterSource.Database")
        AddBool("LoLo_UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.", False, "Visible,LoLo_ParameterSource.Database")
        ' Two-part AND: the source must be Database and the checkbox above must be checked; the
        ' where-string and order-by tag fields below follow the same pattern with their own
        ' checkboxes.
        AddStr("LoLo_TagForTableName", "", "The Tag and parameter that will specify the name of the Table of View when Set Table Name with Tag is enabled.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_ParameterSource.Database & LoLo_UseTagValueForTableName.IsChecked")
        AddStr("LoLo_FieldName", "Field Name", "The column name to read the value from or write the value to.", "", "Visible,LoLo_ParameterSource.Database")
        ' Generic enum over DBFieldTypes with default Double, shown only for Database.
        AddEnum(Of ClassFENREVELProperties.DBFieldTypes)("LoLo_FieldDataType", "Field Data Type", "The data type of the field.", ClassFENREVELProperties.DBFieldTypes.Double, "Visible,LoLo_ParameterSource.Database")
        AddStr("LoLo_WhereString", "Where String", "The filter condition to specify which row to read and update.  When writing values all row matching where statement will be updated.", "", "Visible,LoLo_ParameterSource.Database")
        AddBool("LoLo_UseTagValueForWhereString", "Set Where String with Tag -->", "When enabled the Where String can be dynamically set with a Tag Parameter value.", False, "Visible,LoLo_ParameterSource.Database")
        AddStr("LoLo_TagForWhereString", "", "The Tag and parameter that will specify the Where String when Set Where String with Tag is enabled.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_ParameterSource.Database & LoLo_UseTagValueForWhereString.IsChecked")
        ' Per its help, order-by decides which row the top-1 read picks, which matters when the
        ' where string matches several rows.
        AddStr("LoLo_OrderByString", "Order By String", "The condition order the records to use top 1 when reading.", "", "Visible,LoLo_ParameterSource.Database")
        AddBool("LoLo_UseTagValueForOrderByString", "Set Order By String with Tag -->", "When enabled the Order By String can be dynamically set with a Tag Parameter value.", False, "Visible,LoLo_ParameterSource.Database")
        AddStr("LoLo_TagForOrderByString", "", "The Tag and parameter that will specify the Order By String when Set Order By String with Tag is enabled.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_ParameterSource.Database & LoLo_UseTagValueForOrderByString.IsChecked")

        ' Modbus block, every entry requiring LoLo_ParameterSource.Modbus; the S suffix makes the
        ' default 1 a Short to match AddInt16, while the other numeric fields use AddInt with
        ' Integer defaults.
        AddInt16("LoLo_ModbusDeviceAddress", "Device Address", "Set the Modbus Device Address.", 1S, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.Modbus", "")
        AddEnum(Of ClassFENREVELProperties.ModbusMemoryTypes)("LoLo_ModbusMemoryType", "Memory Type -->", "Set the Modbus Memory Type", ClassFENREVELProperties.ModbusMemoryTypes.Holding_x_Register, "Visible,LoLo_ParameterSource.Modbus")
        ' Per the help, the memory type supplies the base address: Holding_x_Register with Address
        ' 1 addresses 40,000, and zero-based addressing, which defaults to True below, subtracts 1
        ' before sending.
        AddInt("LoLo_ModbusAddress", "Address", "Modbus address of point.  Use Zero Based Addressing to offset the address by 1." & vbCrLf & "The Memory Type selected will automatically add the necessary base address.  For example to address 40,000 set the Memory Type to Holding Register and the Address as 1." & vbCrLf & "Extended Addressing is also supported", 1, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.Modbus", "")
        AddEnum(Of ClassFENREVELProperties.ModbusDataTypes)("LoLo_ModbusDataType", "Modbus Data Type", "How the raw Modbus register bytes are interpreted for this point - integer, floating point, boolean, or string.", ClassFENREVELProperties.ModbusDataTypes.Int16, "Visible,LoLo_ParameterSource.Modbus")
        ' Bit position matters only for the three integer-as-boolean types, hence the OR group
        ' nested inside the Modbus test; default 0.
        AddInt("LoLo_ModbusBitPosition", "Bit Position -->", "Bit position within Integer.", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.Modbus & (LoLo_ModbusDataType.Int16_x_As_x_Boolean | LoLo_ModbusDataType.Int32_x_As_x_Boolean | LoLo_ModbusDataType.Int64_x_As_x_Boolean)", "")
        ' Word count for string data, default 2 words, shown only when the data type is
        ' StringType.
        AddInt("LoLo_ModbusNumberOfWordsForString", "Number Of Words", "The length Of the Modbus String When the Modbus Data Type is set to String.", 2, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.Modbus & LoLo_ModbusDataType.StringType", "")
        AddBool("LoLo_ModbusZeroBasedAddressing", "Zero Based Address -->", "When enabled subtracts 1 from address before communicating To device.", True, "Visible,LoLo_ParameterSource.Modbus")
        AddBool("LoLo_ModbusLittleEndian", "Little-Endian -->", "Reverse word order for 64 bit values.", False, "Visible,LoLo_ParameterSource.Modbus")
        AddBool("LoLo_ModbusWordSwap", "Word Swap -->", "Swaps Modbus words.", False, "Visible,LoLo_ParameterSource.Modbus")
        AddBool("LoLo_ModbusByteSwap", "Byte Swap", "Swaps Modbus bytes.", False, "Visible,LoLo_ParameterSource.Modbus")
        ' Packet limits are split by memory type: words for the two register types here (default
        ' 125) and bits for coil and input status on the next line (default 2000), so only one of
        ' the two shows at a time.
        AddInt("LoLo_ModbusMaxWordsPerPacket", "Max Words per Packet", "The maximum number of words per packet.", 125, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.Modbus & (LoLo_ModbusMemoryType.Holding_x_Register | LoLo_ModbusMemoryType.Input_x_Register)", "")
        AddInt("LoLo_ModbusMaxBitsPerPacket", "Max Bits per Packet", "The maximum number of bits per packet.", 2000, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.Modbus & (LoLo_ModbusMemoryType.Coil_x_Status | LoLo_ModbusMemoryType.Input_x_Status)", "")

        ' The condition is a plain OR of the three AB_x_ sources, while the data type below lists
        ' only AB_x_Logix and AB_x_Smart, so AB_x_Classic shows the address without a type choice.
        AddStr("LoLo_ABAddress", "Address", "The Allen Bradley variable address.", ClassProperty.ePropInputType.ABLogixAddress, "Visible,LoLo_ParameterSource.AB_x_Logix | LoLo_ParameterSource.AB_x_Smart | LoLo_ParameterSource.AB_x_Classic")
        AddEnum(Of ClassFENREVELProperties.ABLogixDataTypes)("LoLo_ABLogixDataType", "AB Data Type", "Set the Data Type For AB Logix.  Use AUTO If you are uncertain Of your data type.", ClassFENREVELProperties.ABLogixDataTypes.AUTO, "Visible,LoLo_ParameterSource.AB_x_Logix | LoLo_ParameterSource.AB_x_Smart")
        ' This AddStr call passes the condition straight after the help text, with no default or
        ' input type.
        AddStr("LoLo_SiemensAddress", "Address", "The Siemens variable address.  See " & OEMSettings.OEM_Help_Web_Page & "Data Sources-Siemens-Siemens Address Syntax For address syntax.", "Visible,LoLo_ParameterSource.Siemens")
        AddEnum(Of ClassFENREVELProperties.SiemensDataTypes)("LoLo_SiemensDataType", "Siemens Data Type -->", "Set the Data Type For Siemens.", ClassFENREVELProperties.SiemensDataTypes.Int16, "Visible,LoLo_ParameterSource.Siemens")
        ' String length default 254, shown only when the Siemens data type is String.
        AddInt("LoLo_SiemensStringLength", "String Length -->", "The length Of the Siemens String When the Siemens Data Type is set to String.", 254, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.Siemens & LoLo_SiemensDataType.String", "")
        ' Array length default 1 is shared through one OR by Siemens and all three AB_x_ sources.
        AddInt("LoLo_ArrayLength", "Array Length", "The length Of the Array.", 1, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.Siemens | LoLo_ParameterSource.AB_x_Logix | LoLo_ParameterSource.AB_x_Smart | LoLo_ParameterSource.AB_x_Classic", "")
        ' CANBus is also in the exclusion lists of most driver-interface entries below, so these
        ' three fields and the driver picker make up its configuration.
        AddEnum(Of ClassFENREVELProperties.CANBusBlockTypes)("LoLo_CANBusBlockType", "Block Type -->", "Set the Block Type For CANBus.", ClassFENREVELProperties.CANBusBlockTypes.Binary, "Visible,LoLo_ParameterSource.CANBus")
        AddInt("LoLo_CANBusBlockNumber", "Block Number -->", "Set the CANBus Block Number.", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.CANBus", "")
        AddInt("LoLo_CANBusIndex", "Index", "Set the CANBus Index.", 1, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.CANBus", "")

        ' SNMP Additional Parameters
        AddStr("LoLo_SNMPOid", "OID", "Numeric object identifier to read, e.g. 1.3.6.1.2.1.1.3.0 (sysUpTime). Scalar objects end in .0; table cells end in the row index. MIB names are not supported.", "", ClassProperty.ePropInputType.SNMPOID, "Visible,LoLo_ParameterSource.SNMP")
        ' Write type default Auto; it and the OID entry above are the only SNMP fields, both keyed
        ' on the SNMP source.
        AddEnum(Of ClassFENREVELProperties.SNMPValueTypes)("LoLo_SNMPWriteType", "Write Type", "SNMP type used when this parameter is written. Auto uses the type the agent last returned for the OID, which is right for almost every writable object.", ClassFENREVELProperties.SNMPValueTypes.Auto, "Visible,LoLo_ParameterSource.SNMP")

        ' Kafka Additional Parameters
        AddStr("LoLo_KafkaTopic", "Topic", "The Kafka topic that supplies this parameter's value when the Data Source is Kafka.", "", "Visible,LoLo_ParameterSource.Kafka")

        ' Sparkplug B Additional Parameters
        AddStr("LoLo_SpBClientGroupID", "Client Group ID", "Sparkplug B Client Group ID.", "", "Visible,LoLo_ParameterSource.Sparkplug_x_B")
        ' Sparkplug_x_B identifies a metric by four strings, group, edge node, device and metric
        ' name, each defaulting to empty and shown only for that source.
        AddStr("LoLo_SpBClientEdgeNodeID", "Client Edge Node ID", "Sparkplug B Client Edge Node ID.", "", "Visible,LoLo_ParameterSource.Sparkplug_x_B")
        AddStr("LoLo_SpBClientDeviceID", "Client Device ID", "Sparkplug B Client Device ID.", "", "Visible,LoLo_ParameterSource.Sparkplug_x_B")
        AddStr("LoLo_SpBClientMetricName", "Client Metric Name", "Sparkplug B Client Metric Name.", "", "Visible,LoLo_ParameterSource.Sparkplug_x_B")

        ' MQTT Additional Parameters
        AddStr("LoLo_MQTTTopic", "Topic", "The MQTT topic this parameter subscribes to for its value when the Data Source is MQTT.", "", "Visible,LoLo_ParameterSource.MQTT")
        ' QoS defaults to AtMostOnce and shows only for MQTT.
        AddEnum(Of ClassFENREVELProperties.QosTypes)("LoLo_MQTTQoS", "Quality Of Service", "MQTT Quality Of Service.", ClassFENREVELProperties.QosTypes.AtMostOnce, "Visible,LoLo_ParameterSource.MQTT")
        ' Topic timeout, in seconds with default 0, is shared by MQTT and Sparkplug_x_B through an
        ' OR; the timestamp and quality flags after it are MQTT only.
        AddInt("LoLo_MQTTTopicTimeout", "Topic Timeout", "MQTT Topic Timeout.", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.MQTT | LoLo_ParameterSource.Sparkplug_x_B", "Seconds")
        AddBool("LoLo_MQTTIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the MQTT data.", False, "Visible,LoLo_ParameterSource.MQTT")
        AddBool("LoLo_MQTTIncludeQuality", "Include Quality", "Include the quality In the MQTT data.", False, "Visible,LoLo_ParameterSource.MQTT")

        ' AWS IoT Gateway Additional Parameters
        AddStr("LoLo_AWSIoTGatewayTopic", "Topic", "AWS IoT Gateway Topic.", "", "Visible,LoLo_ParameterSource.AWS_x_IoT_x_Gateway")
        ' AWS_x_IoT_x_Gateway mirrors the MQTT fields except for QoS, and its timeout is not
        ' shared with any other source.
        AddInt("LoLo_AWSIoTGatewayTopicTimeout", "Topic Timeout", "AWS IoT Gateway Topic Timeout.", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_ParameterSource.AWS_x_IoT_x_Gateway", "Seconds")
        AddBool("LoLo_AWSIoTGatewayIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the AWS IoT Gateway data.", False, "Visible,LoLo_ParameterSource.AWS_x_IoT_x_Gateway")
        AddBool("LoLo_AWSIoTGatewayIncludeQuality", "Include Quality", "Include the quality In the AWS IoT Gateway data.", False, "Visible,LoLo_ParameterSource.AWS_x_IoT_x_Gateway")

        'Misc Driver Options
        AddStr("LoLo_OPCAccessPath", "Access Path", "Set the OPC Access Path from a classic OPC DA Server.  Most OPC Servers Do Not require an Access Path.  It is very rare that the OPC Server needs this Property.", "", "Visible,LoLo_ParameterSource.OPC")
        ' OPC has its own enable-by-tag and device-read pairs, separate from the driver-interface
        ' pairs further down, which exclude OPC.
        AddBool("LoLo_OPCEnableComm", "Enable by Tag -->", "Enable Or Disable OPC Classic communications based On a Tag.  When the value Of the Tag defined is True the communications To the OPC Item is enabled, When False it is disabled.", False, "Visible,LoLo_ParameterSource.OPC")
        AddStr("LoLo_OPCEnableCommTag", "", "The Tag that will enable Or disable communications To the OPC Item When the Enable by Tag Property is enabled.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_ParameterSource.OPC & LoLo_OPCEnableComm.IsChecked")
        ' Device read switches OPC to reads triggered by the tag's false-to-true transition; the
        ' update rate below hides while this is checked.
        AddBool("LoLo_EnableDeviceRead", "Device Read -->", "When enabled the Tag defined For the Device Read will control communications To only read the OPC Item With a SyncRead When the tag transitions from False To True.  Normal asynchronous communications is disabled If this Property is enabled.", False, "Visible,LoLo_ParameterSource.OPC")
        AddStr("LoLo_DeviceReadTag", "", "The Tag that will cause a syncread To the OPC Item When the value transitions from False To True.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_ParameterSource.OPC & LoLo_EnableDeviceRead.IsChecked")
        ' Update rate default 1 second, visible for OPC only when device read is off.
        AddDouble("LoLo_OPCUpdateRate", "OPC Update Rate -->", "OPC Update Rate.  Each unique rate creates an individual Group In the Server for subscription.", 1, "Visible,LoLo_ParameterSource.OPC & !LoLo_EnableDeviceRead.IsChecked", "Seconds")
        ' OPC UA block: every entry keys on OPC_x_UA; the id type defaults to String.
        AddEnum(Of ClassFENREVELProperties.OPCUAIDTypes)("LoLo_OPCUAIdType", "IdType", "OPC UA Id Type.", ClassFENREVELProperties.OPCUAIDTypes.String, "Visible,LoLo_ParameterSource.OPC_x_UA")
        AddStr("LoLo_OPCUANodeID", "NodeId", "OPC UA NodeId.", ClassProperty.ePropInputType.OPCUANodeID, "Visible,LoLo_ParameterSource.OPC_x_UA")
        AddStr("LoLo_OPCUANamespace", "Namespace", "OPC UA Namespace.", "", "Visible,LoLo_ParameterSource.OPC_x_UA")
        AddBool("LoLo_OPCUARegisterNodeID", "Register NodeId", "Registers the NodeId with the server for optimized reading and writing with reduced packet size in OPC UA communications.", False, "Visible,LoLo_ParameterSource.OPC_x_UA")
        ' The UI suffix makes the default 1 a UInteger to match AddUInt32.
        AddUInt32("LoLo_OPCUAQueueSize", "Queue Size", "Queue Size for OPC UA Node.", 1UI, "Visible,LoLo_ParameterSource.OPC_x_UA")
        AddBool("LoLo_OPCUADiscardOldest", "Discard Oldest", "Discard Oldest for OPC UA Node.", True, "Visible,LoLo_ParameterSource.OPC_x_UA")
        ' Sampling interval defaults to -1 rather than a positive number of seconds.
        AddDouble("LoLo_OPCUASamplingInterval", "Sampling Interval", "Sampling Interval for OPC UA Node.", -1, "Visible,LoLo_ParameterSource.OPC_x_UA", "Seconds")
        AddEnum(Of ClassFENREVELProperties.OPCUADataChangeTriggerTypes)("LoLo_OPCUADataChangeTrigger", "Data Change Trigger", "Data Change Trigger type for OPC UA Node.", ClassFENREVELProperties.OPCUADataChangeTriggerTypes.StatusValue, "Visible,LoLo_ParameterSource.OPC_x_UA")
        AddEnum(Of ClassFENREVELProperties.OPCUADeadbandTypes)("LoLo_OPCUADeadbandType", "Deadband Type", "Deadband Type for OPC UA Node.", ClassFENREVELProperties.OPCUADeadbandTypes.None, "Visible,LoLo_ParameterSource.OPC_x_UA")
        ' The deadband value hides while the deadband type is None, which is its default, so by
        ' default it does not show.
        AddDouble("LoLo_OPCUADeadband", "Deadband", "Deadband for OPC UA Node.", 0, "Visible,LoLo_ParameterSource.OPC_x_UA & !LoLo_OPCUADeadbandType.None", "")

        ' Polling rate shows for sources outside an exclusion list that, unlike the driver
        ' picker's, also drops OPC_x_UA, CANBus, MQTT, Sparkplug_x_B, Kafka and Azure_x_IoT, and
        ' it hides when driver-interface device read is checked.
        AddDouble("LoLo_DriverInterfacePollingRate", "Polling Rate -->", "Polling rate for Driver Interface item.", 1, "Visible,!LoLo_ParameterSource.Value & !LoLo_ParameterSource.Calculation & !LoLo_ParameterSource.Simulation & !LoLo_ParameterSource.File & !LoLo_ParameterSource.OPC & !LoLo_ParameterSource.OPC_x_UA & !LoLo_ParameterSource.Tag & !LoLo_ParameterSource.Time & !LoLo_ParameterSource.System & !LoLo_ParameterSource.UDP_x_Client_x_Tag & !LoLo_ParameterSource.CANBus & !LoLo_ParameterSource.MQTT & !LoLo_ParameterSource.Sparkplug_x_B & !LoLo_ParameterSource.Kafka & !LoLo_ParameterSource.Azure_x_IoT & !LoLo_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")
        ' Publishing interval is the OPC_x_UA counterpart of the polling rate, with the same
        ' device-read suppression.
        AddDouble("LoLo_DriverInterfacePublishingInterval", "Publishing Interval -->", "Publishing interval for OPC UA item.", 1, "Visible,LoLo_ParameterSource.OPC_x_UA & !LoLo_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")
        ' Enable-by-tag uses a shorter exclusion list than the polling rate: MQTT, Sparkplug_x_B
        ' and Kafka still show it.
        AddBool("LoLo_DriverInterfaceEnableComm", "Enable by Tag -->", "Enable or Disable communications based on a Tag.  When the value of the Tag defined is true the communications to the Item is enabled, when false it is disabled.", False, "Visible,!LoLo_ParameterSource.Value & !LoLo_ParameterSource.Calculation & !LoLo_ParameterSource.Simulation & !LoLo_ParameterSource.File & !LoLo_ParameterSource.OPC & !LoLo_ParameterSource.Tag & !LoLo_ParameterSource.Time & !LoLo_ParameterSource.System & !LoLo_ParameterSource.UDP_x_Client_x_Tag & !LoLo_ParameterSource.Azure_x_IoT & !LoLo_ParameterSource.CANBus")
        ' Same exclusions as the checkbox above plus the checkbox itself, so the tag field appears
        ' only once the box is checked for an eligible source.
        AddStr("LoLo_DriverInterfaceEnableCommTag", "", "The Tag that will enable or disable communications to the OPC Item when the Enable by Tag property is enabled.", ClassProperty.ePropInputType.UDTTag, "Visible,!LoLo_ParameterSource.Value & !LoLo_ParameterSource.Calculation & !LoLo_ParameterSource.Simulation & !LoLo_ParameterSource.File & !LoLo_ParameterSource.OPC & !LoLo_ParameterSource.Tag & !LoLo_ParameterSource.Time & !LoLo_ParameterSource.System & !LoLo_ParameterSource.UDP_x_Client_x_Tag & !LoLo_ParameterSource.CANBus & !LoLo_ParameterSource.Azure_x_IoT & LoLo_DriverInterfaceEnableComm.IsChecked")
        ' Device read excludes MQTT, Sparkplug_x_B and Kafka in addition to the enable-by-tag
        ' list, so those sources can be enabled by tag but get no device-read option.
        AddBool("LoLo_DriverInterfaceEnableDeviceRead", "Device Read -->", "When enabled the Tag defined for the Device Read will control communications to only read the item with when the tag transitions from false to true.  Normal polling communications is disabled if this property is enabled.", False, "Visible,!LoLo_ParameterSource.Value & !LoLo_ParameterSource.Calculation & !LoLo_ParameterSource.Simulation & !LoLo_ParameterSource.File & !LoLo_ParameterSource.OPC & !LoLo_ParameterSource.Tag & !LoLo_ParameterSource.Time & !LoLo_ParameterSource.System & !LoLo_ParameterSource.UDP_x_Client_x_Tag & !LoLo_ParameterSource.Azure_x_IoT & !LoLo_ParameterSource.CANBus & !LoLo_ParameterSource.MQTT & !LoLo_ParameterSource.Sparkplug_x_B & !LoLo_ParameterSource.Kafka")
        ' Trigger tag: the same exclusions as the checkbox above plus that checkbox being checked.
        AddStr("LoLo_DriverInterfaceDeviceReadTag", "", "The Tag that will cause a read for the item when the value transitions from false to true if Device Read is enabled.", ClassProperty.ePropInputType.UDTTag, "Visible,!LoLo_ParameterSource.Value & !LoLo_ParameterSource.Calculation & !LoLo_ParameterSource.Simulation & !LoLo_ParameterSource.File & !LoLo_ParameterSource.OPC & !LoLo_ParameterSource.Tag & !LoLo_ParameterSource.Time & !LoLo_ParameterSource.System & !LoLo_ParameterSource.UDP_x_Client_x_Tag & !LoLo_ParameterSource.CANBus & !LoLo_ParameterSource.Azure_x_IoT & !LoLo_ParameterSource.MQTT & !LoLo_ParameterSource.Sparkplug_x_B & !LoLo_ParameterSource.Kafka & LoLo_DriverInterfaceEnableDeviceRead.IsChecked")

        ' Default Ramp, shown only for Simulation; the rate on the next line is in seconds with
        ' default 1.
        AddEnum(Of ClassFENREVELProperties.SimulationTypes)("LoLo_SimulationType", "Simulation Type", "Ramp will increment in value from 0 to 99." & vbCrLf & "Sine will change value from -1 to 1 based on the time each 60 seconds." & vbCrLf & "Random will result in a random number with a range of 0 to 99" & vbCrLf & "Toggle will transition between true and false", ClassFENREVELProperties.SimulationTypes.Ramp, "Visible,LoLo_ParameterSource.Simulation")
        AddDouble("LoLo_SimulationRate", "Simulation Rate", "The rate of value changing for Simulation data.", 1, "Visible,LoLo_ParameterSource.Simulation", "Seconds")

        ' Gain and offset hide for the Value and File sources. By the help formula with Gain 2 and
        ' Offset 5, a raw 10 becomes 10 * 2 + 5 = 25, and writing 25 sends (25 - 5) / 2 = 10 back.
        AddDouble("LoLo_Gain", "Gain -->", "The Gain is a multiplier to the raw incoming value except when the Data Source is Value:" & vbCrLf & "Value = Raw Value * Gain + Offset" & vbCrLf & "When writing to an item the calculation is reversed:" & vbCrLf & "Output Value = (Value - Offset) / Gain", 1, "Visible,!LoLo_ParameterSource.Value & !LoLo_ParameterSource.File", "")
        AddDouble("LoLo_Offset", "Offset", "The Offset is an addition to the raw incoming value except when the Data Source is Value:" & vbCrLf & "Value = Raw Value * Gain + Offset" & vbCrLf & "When writing to an item the calculation is reversed:" & vbCrLf & "Output Value = (Value - Offset) / Gain", 0, "Visible,!LoLo_ParameterSource.Value & !LoLo_ParameterSource.File", "")

        ' The fixed limit, default 100, shown only when the source is Value; for any other source
        ' the limit comes from the source fields above.
        AddDouble("LoLo_Value", "Low Low Limit -->", "The Low Low Limit when Data Source is set to Value.", 100, "Visible,LoLo_ParameterSource.Value", "")
        ' Deadband and out-of-range have no condition, so they show for every source and every
        ' enable mode.
        AddDouble("LoLo_AlarmDeadband", "Deadband", "The amount that the value must be within the limit before the alarm condition is cleared", 0, "", "")
        ' Default Double.MinValue is the lowest Double, so no finite value lies below it and the
        ' default sets no floor.
        AddDouble("LoLo_OutOfRange", "Out of Range", "When the value goes below the Out of Range value the alarm limit is not evaluated and the alarm is disabled.", Double.MinValue, "", "")
        ' Read Only hides for the sources whose help texts call their values read only
        ' (Calculation, Tag, Time, System) and also for Simulation, UDP_x_Client_x_Tag and
        ' Sparkplug_x_B.
        AddBool("LoLo_ReadOnlyValue", "Read Only", "When enabled the value of the parameter cannot be written to.", False, "Visible,!LoLo_ParameterSource.Calculation & !LoLo_ParameterSource.Tag & !LoLo_ParameterSource.Time & !LoLo_ParameterSource.System & !LoLo_ParameterSource.Simulation & !LoLo_ParameterSource.UDP_x_Client_x_Tag & !LoLo_ParameterSource.Sparkplug_x_B")
        ' Date window: the two date fields below show only while this is checked; this AddDate
        ' overload takes no default value.
        AddBool("LoLo_DateRangeDisable", "Date Disable -->", "Disable the alarm between a Start date and End date.", False, "")
        AddDate("LoLo_DateRangeDisableStart", "Start: -->", "", "Visible,LoLo_DateRangeDisable.IsChecked")
        AddDate("LoLo_DateRangeDisableEnd", "End:", "The alarm will be disabled between the 2 dates specified.", "Visible,LoLo_DateRangeDisable.IsChecked")
        ' Daily window is four separate Integer fields with default 0 each; this method sets no
        ' range on them, so hours and minutes are not bounded here.
        AddBool("LoLo_DailyTimeRangeDisable", "Daily Disable -->", "Disable the alarm daily between the Start Hour and Minute and the End Hour and Minute.", False, "")
        AddInt("LoLo_DailyTimeRangeDisableStartHour", "-->", "", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_DailyTimeRangeDisable.IsChecked", "")
        AddInt("LoLo_DailyTimeRangeDisableStartMinute", ": -->", "", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_DailyTimeRangeDisable.IsChecked", "")
        AddInt("LoLo_DailyTimeRangeDisableEndHour", "to -->", "", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_DailyTimeRangeDisable.IsChecked", "")
        AddInt("LoLo_DailyTimeRangeDisableEndMinute", ":", "The alarm will be disabled between the 2 times specified in hours and minutes.", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_DailyTimeRangeDisable.IsChecked", "")

        ' Alarm text has no condition; the mode below decides whether it is used as is, extended,
        ' replaced or computed.
        AddStr("LoLo_Desc", "Alarm Text", "Alarm text to use for Alarm Logging, Alarm Notfication, and .NET and Web Alarm interface." & vbCrLf & "The Alarm Text can be fixed or dynamic with the Dynamic Alarm Text attribute.", "")
        ' Five modes with default Static_x_Alarm_x_Text; the text tag below is tested against
        ' three tag-based members and the calculation against Calculation.
        AddEnum(Of ClassFENREVELProperties.DynamicAlarmTextTypes)("LoLo_SetAlarmTextType", "Alarm Text Type", "The Alarm Text of an alarm message can be dynamic based on other Tag values." & vbCrLf &
            "The following options can be used for changing the Alarm Text" & vbCrLf &
            "Static Alarm Text: No change to the alarm text is performed, the default Alarm Text is used." & vbCrLf &
            "Prepend Alarm Text: Adds the value of the dynamic alarm text tag ahead of the base Alarm Text." & vbCrLf &
            "Overwrite Alarm Text: Replaces the alarm text entirely with the value of the dynamic alarm text tag." & vbCrLf &
            "Append Alarm Text: Appends the value of the dynamic alarm text after the base Alarm Text." & vbCrLf &
            "Calculation: The alarm text is replaced with the result of a Calculation." & vbCrLf &
            "When the alarm occurs the current value of the alarm message is locked for that instance of the alarm so when it is acknowledged or it clears the message is the same for all states.", ClassFENREVELProperties.DynamicAlarmTextTypes.Static_x_Alarm_x_Text, "")
        ' Visible for three of the modes through an OR of LoLo_SetAlarmTextType members; with the
        ' default static mode it stays hidden.
        AddStr("LoLo_SetAlarmTextTag", "Dynamic Text Tag", "Set the Tag that will contain the string value to update the alarm text.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_SetAlarmTextType.Preset_x_Alarm_x_Text | LoLo_SetAlarmTextType.Overwrite_x_Alarm_x_Text | LoLo_SetAlarmTextType.Append_x_Alarm_x_Text")
        AddStr("LoLo_SetAlarmTextCalculation", "Calculation", "Edit the logic equation When the Dyanmic Alarm Text is set to Calculation.  See " & OEMSettings.OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", ClassProperty.ePropInputType.Calculation, "Visible,LoLo_SetAlarmTextType.Calculation")
        ' Group is an untyped enum with default Nothing; per its help a user may also type a new
        ' group name.
        AddEnum("LoLo_AlarmGroup", "Group -->", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. Simply enter the new alarm group or select from the existing list of groups.  OPC, System, and Tag Client are default alarm groups used to identify system and communication alarms.", Nothing, "")
        ' Priority is an Integer field; 2,147,483,647 in the help is Integer.MaxValue, the top of
        ' its range.
        AddInt("LoLo_AlarmPriority", "Priority", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. The valid range is from 0 to 2,147,483,647.", 0, ClassProperty.ePropInputType.Integer, "", "")
        ' Delay in seconds, default 0; the chained Detail call carries the note about updating
        ' alarm status without waiting for the delay.
        AddInt("LoLo_AlarmDelayTime", "Time Delay", "The time delay in seconds that the alarm condition must remain active before the alarm is posted as an active alarm. The date and time when the alarm first became active is used as the alarm date and time, not the date and time it was posted as an active alarm.", 0, ClassProperty.ePropInputType.Integer, "", "Seconds").Detail("If you would Like the AlarmStatus parameter To be set immediately and not wait for the Time Delay use Configure-Options to set Update Alarm Status Immediately without Alarm Time Delay.")
        AddBool("LoLo_LogAsEvent", "Log As Event", "When the Value reaches the alarm limit the event will not be indicated and recorded as an alarm with acknowledge state, but instead as an event that just records the one instance of when it reaches the alarm limit.", False, "")
        ' The offset is an Integer number of hours, so this field cannot express a fractional-hour
        ' shift.
        AddInt("LoLo_TimeStampOffsetHours", "Time Stamp Offset", "The amount of time to offset the alarm timestamp to match a particular time zone.  If you prefer to use Universal Time Code enable the property Use UTC Timestamp under Configure-Options-Time.", 0, ClassProperty.ePropInputType.Integer, "", "Hours")

        AddStr("LoLo_Units", "Units", "Engineering Units of the alarm limit and value.", "")
        AddStr("LoLo_Document", "Document", "The document path that is included in an alarm message.", ClassProperty.ePropInputType.FilePath, "")
        ' The product name is concatenated from OEMSettings when this method runs, so the help
        ' follows the OEM settings in effect then.
        AddBool("LoLo_IsTrendPoint", "Trend Point", "Enable Trend Point to have the Parameter available for trending from " & OEMSettings.OEM_Short_Product_Name & " Trend .NET and " & OEMSettings.OEM_Short_Product_Name & " Web Trend.   You can data log a Parameter value without trending the point If desired.", False, "")
        ' High and Low Range, defaults 100 and 0, serve both the trend axis and, when Limit Writes
        ' is on, the write bounds; with these defaults a write of 150 lies outside the range.
        AddDouble("LoLo_HighRange", "High Range -->", "The Default Y Axis Range High For a trend pen and the high limit when Limit Writes is enabled.", 100, "", "")
        AddDouble("LoLo_LowRange", "Low Range", "The Default Y Axis Range Low For a trend pen and the low limit when Limit Writes is enabled.", 0, "", "")
        AddBool("LoLo_LimitWrites", "Limit Writes within Range", "Limit writes from users and clients within the High Range and Low Range.", False, "")

        ' Four options with default Normal_x_Bad_x_Quality; hidden for Time, System and
        ' Simulation, and its selection drives the visibility of the three entries that follow.
        AddEnum(Of ClassFENREVELProperties.SourceWhenBadTypes)("LoLo_SourceValuesOnBadQuality", "Source When Bad -->", "Allows the value and data quality to be overridden when the value quality is bad." & vbCrLf &
            "The following are the four (4) available options for Source When Bad:" & vbCrLf &
            "Normal Bad Quality: When the data source is bad quality the result is bad quality. With Calculations any one of the source tags in the calculation being bad quality will cause the result to be bad quality." & vbCrLf &
            "Set Sources To Default Value: When the data source quality is bad the source value is overridden to be what is set as Default Value with the data type of Default Value Type. With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set to the Default Value when its individual data quality is bad. This will result in the calculation performing the equation with the remaining actual values with tags with good quality and overriding the values for the tags that are bad quality." & vbCrLf &
            "Hold Sources To Last Good Value:  When the data sources quality changes to bad quality the last good value will be used as the data source.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be held with its last good value when its individual data quality is bad. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with each individual tags last good quality." & vbCrLf &
            "Set Sources To Tag Value: When the data sources quality is bad the value from another " & OEMSettings.OEM_Product_Name & " Tag will be used.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set from the other Tag value. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with the assigned tag's value.", ClassFENREVELProperties.SourceWhenBadTypes.Normal_x_Bad_x_Quality, "Visible,!LoLo_ParameterSource.Time & !LoLo_ParameterSource.System & !LoLo_ParameterSource.Simulation")
        ' Visible only for OPC with a mode other than Normal_x_Bad_x_Quality; default True, with
        ' the longer wording passed to Detail.
        AddBool("LoLo_OverrideOPCQualityOnBadQuality", "Override OPC Quality When Bad", "Forces good OPC quality onto the OPC Systems.NET OPC Server output when Source When Bad is set to anything other than Normal Bad Quality and the Data Source is an OPC Item.", True, "Visible,LoLo_ParameterSource.OPC & !LoLo_SourceValuesOnBadQuality.Normal_x_Bad_x_Quality").Detail("Forces the OPC Quality that is passed onto the OPC Systems.NET OPC Server to good quality when the Data Source When Bad Quality is set to something other than the default of Normal Bad Quality and the Data Source is set to an OPC Item.")
        ' Each follow-up field shows only for its own mode: the default value for
        ' Set_x_Sources_x_To_x_Default_x_Value, the tag for Set_x_Sources_x_To_x_Tag_x_Value; the
        ' hold-last-good mode has no extra field here.
        AddDouble("LoLo_DefaultValue", "Default Value", "The value to use when the Source When Bad is set to Set Sources to Default Value.  See Source When Bad for full description.", 0, "Visible,LoLo_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Default_x_Value", "")
        AddStr("LoLo_TagForSourceOnBadQuality", "Tag When Bad", "When Source When Bad is set to Set Sources To Tag Value this is the tag parameter to use for the value to set the source when the data quality is bad.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Tag_x_Value")

        ' Master switch for time-on tracking; every entry down to the reset tag keys on it being
        ' checked.
        AddBool("LoLo_TimeOnAndCountEnable", "Enable Time On and Counts", "When enabled it will keep track of how long the alarm is active and how many times it transitions from inactive to active state." & vbCrLf & "The Time On And Counts feature will keep track of the following" & vbCrLf & "How Long the alarm is active for the current instance." & vbCrLf & "How Long the alarm is active for the current day." & vbCrLf & "How Long the alarm is active for Period 1." & vbCrLf & "How Long the alarm is active for Period 2." & vbCrLf & "How Long the alarm is active for all of time." & vbCrLf & "How many times the alarm state has transitioned from inactive to active for the current day." & vbCrLf & "How many times the alarm state has transitioned from inactive to active for Period 1." & vbCrLf & "How many times the alarm state has transitioned from inactive to active for Period 2." & vbCrLf & "How many times the alarm state has transitioned from inactive to active For all of time.", False, "")
        ' Daily reset time as separate hour and minute fields, each default 0, so by default the
        ' current-day totals reset at 00:00.
        AddInt("LoLo_TimeOnAndCountCurrentDayResetHour", "Daily Reset -->", "", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_TimeOnAndCountEnable.IsChecked", "")
        AddInt("LoLo_TimeOnAndCountCurrentDayResetMinute", ":", "The time of day that the Time On and Counts is reset for the time and counts for the Current Day", 0, ClassProperty.ePropInputType.Integer, "Visible,LoLo_TimeOnAndCountEnable.IsChecked", "")
        ' Time-on units default to Hours.
        AddEnum(Of ClassFENREVELProperties.TimeOnTypes)("LoLo_TimeOnUnits", "Time On Units", "The Time On values can be returned as Hours, Minutes, or Seconds", ClassFENREVELProperties.TimeOnTypes.Hours, "Visible,LoLo_TimeOnAndCountEnable.IsChecked")
        ' Period lengths are in minutes with default 0 each; for example 1440 would cover one day.
        AddDouble("LoLo_TimeOnAndCountPeriod1Minutes", "Period 1 -->", "The total time in minutes to track for Period 1 of Time On and Counts.", 0, "Visible,LoLo_TimeOnAndCountEnable.IsChecked", "Minutes")
        AddDouble("LoLo_TimeOnAndCountPeriod2Minutes", "Period 2", "The total time in minutes to track for Period 2 of Time On and Counts.", 0, "Visible,LoLo_TimeOnAndCountEnable.IsChecked", "Minutes")
        AddBool("LoLo_ResetTimeOnAndCount", "Reset Time On and Counts Tag -->", "When enabled the Time On and Counts totals are reset when the Boolean Tag defined transitions from False to True.", False, "Visible,LoLo_TimeOnAndCountEnable.IsChecked")
        ' The reset tag needs both the feature switch and its reset checkbox checked.
        AddStr("LoLo_ResetTimeOnAndCountTag", "", "The Boolean Tag that will reset the Time On and Counts totals when its value transitions from False to True.", ClassProperty.ePropInputType.UDTTag, "Visible,LoLo_TimeOnAndCountEnable.IsChecked & LoLo_ResetTimeOnAndCount.IsChecked")

        ' Closes the tab opened at the top; the caption matches the second argument passed to
        ' BeginTab.
        EndTab("Low Low")

    End Sub

End Class
