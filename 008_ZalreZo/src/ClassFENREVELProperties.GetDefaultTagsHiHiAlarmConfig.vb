' Builds the High High alarm-limit section of the tag property set: a single tab of property
' definitions whose names all start with HiHi_, each with a label, help text, default and a
' visibility expression. The HiHi_ParameterSource enum drives most of the tab, since almost every
' source-specific group is shown or hidden by testing its selected member. Driver-interface
' properties are not fixed here; under a lock they are generated from parallel lists held by
' OASUDI.m_UDIDriverSDK, their own visibility bindings are rewritten into HiHi_-prefixed terms,
' and they are appended straight to m_TagProps. The fixed sections that follow cover per-source
' settings, scaling, the limit value, disable windows, alarm text, trending, bad-quality handling
' and time-on counters.
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports BrateRa.ClassProperty
Imports BrilaRel
Imports Avro.Schema
Imports ZalreZo.ClassOASProperties
Imports Azure
Imports System.Data.Common
Imports Azure.Core
Imports System.Text
Imports System.IO.Ports

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' The order of calls below is the order in which property definitions are created. Every
    ''' visibility expression refers to other HiHi_ names by plain text, and nothing here checks
    ''' those strings. Renaming a property therefore means finding every expression that mentions
    ''' it. Otherwise the dependent property tests a name that no longer exists.
    ''' </summary>
    Private Sub GetDefaultTagsHiHiAlarmConfig(ByVal versionNumber As Integer)
        ' Everything added between this call and EndTab at the bottom belongs to the tab.
        ' Visibility strings use the form "Visible,<condition>". In the condition, Name.IsChecked
        ' tests a Boolean, Name.Member tests an enum selection, ! negates, & and | combine terms,
        ' and parentheses group them. Spaces in enum member names appear as _x_, as in AB_x_Logix.
        BeginTab("TabHiHi", "High High", "appbar.Alarm.png")
        ' This is shown only while HiHi_AlarmEnableWithTag is unchecked. Checking that box hides
        ' this fixed enable and shows HiHi_AlarmEnableTag and HiHi_AlarmEnableWithTagOnFalse in
        ' its place, so only one way of enabling the limit is offered at a time. The default is
        ' False, so a new tag starts with this limit off.
        AddBool("HiHi_AlarmEnable", "Enable Alarm -->", "Each Tag has a High High Limit Parameter which acts as the Tag’s High High Alarm Limit for evaluating alarm conditions from the Value Parameter.  If the value of the Value Parameter exceeds the High High Limit the Tag is considered to be in a High High alarm condition.  A license of .NET Alarm or Web Alarm is required for this the alarm limit to execute.", False, "Visible,!HiHi_AlarmEnableWithTag.IsChecked")
        ' No visibility expression is passed, so this checkbox is always shown. It is the switch
        ' that the three neighbouring properties test.
        AddBool("HiHi_AlarmEnableWithTag", "Enable with Tag -->", "When enabled a Boolean Tag defined controls if the alarm limit is enabled.", False)
        AddStr("HiHi_AlarmEnableTag", "", "Tag that will control when the alarm limit is enabled.", ePropInputType.Tag, "Visible,HiHi_AlarmEnableWithTag.IsChecked")
        ' This reverses the sense of the enabling tag: when checked, a False value on
        ' HiHi_AlarmEnableTag enables the limit. It shares its visibility condition with the tag
        ' field above, so both appear and disappear together.
        AddBool("HiHi_AlarmEnableWithTagOnFalse", "Enable On False", "Alarm will be enabled when tag value is false instead of true.", False, "Visible,HiHi_AlarmEnableWithTag.IsChecked")
        ' No visibility expression is passed, so latching can be set whatever the enable mode. The
        ' default is False.
        AddBool("HiHi_LatchEnable", "Enable Latch", "When Latch Enable is set to true each alarm instance will latch in the active state and will only return to normal when HighHighAlarmLatchReset is set to true after the alarm has returned to normal.", False)
        ' This AddEnum call has no type argument and takes the plain string "Value" as its
        ' default. With Value selected, HiHi_Value becomes visible and Gain and Offset are hidden,
        ' because their conditions start with !HiHi_ParameterSource.Value. The enum members tested
        ' throughout this method are the source names in this help text, with spaces written as
        ' _x_.
        AddEnum("HiHi_ParameterSource", "Alarm Limit Source -->", "The source of where the value for the limit will come from. The Data Source can be set to one of the following types:" + vbCrLf + "Value: Fixed value that can be set in configuration or from any client." + vbCrLf + "AB Classic: Communications to Allen Bradley MicroLogix, SLC 500, and PLC-5." + vbCrLf + "AB Logix: Communications to Allen Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800." + vbCrLf + "AB Smart: Communications to Allen Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800 with self-adapting optimization for invalid addresses." + vbCrLf + "AWS IoT Gateway: Amazon Web Services IoT Gateway." + vbCrLf + "Azure IoT: Azure IoT Data Hub." + vbCrLf + "Calculation: Math equation with multiple tag parameters as a data source. The result is read only and cannot be written to. View the following video to see how to define a Calculation." + vbCrLf + "CanBus: CanBus interface" + vbCrLf + "Database: Read and update database individual column of record in table field name and where statement to specify which record." + vbCrLf + "File: A Binary, Text, or XML file." + vbCrLf + "Kafka: Communications to Kafka clusters." + vbCrLf + "Modbus: Modbus master communications for Modbus TCP, Modbus RTU, and Modbus ASCII all supported on both Ethernet and Serial interfaces." + vbCrLf + "MQTT: Communications to MQTT brokers to send and receive data to MQTT devices and software." + vbCrLf + "OPC: Value from Classic DA 2.XX or 3.0 OPC Server." + vbCrLf + "OPC UA: OPC UA Server." + vbCrLf + "Siemens: Communications to Siemens S7-200, S7-300, S7-400, S7-1200, and S7-1500." + vbCrLf + "Simulation: Dynamic simulation of data." + vbCrLf + "SNMP: Poll and write network devices - switches, UPS and PDU cards, printers - over SNMP v1, v2c or v3." + vbCrLf + "Sparkplug B: Communications to Sparkplug B MQTT brokers to send and receive data to Sparkplug B devices and software." + vbCrLf + "Tag: Value is from another tag parameter from the same service or remote service. The result is read only and cannot be written to." + vbCrLf + "Time: Date and time from the CPU clock." + vbCrLf + "UDP Client Tag: Tag from a remote service with the UDP Broadcast feature enabled." + vbCrLf + "Universal Driver Interfaces will also appear here in the Data Source property", "Value")
        ' The input type is TextBlock and the default is "Uncertain". By its help text, this is a
        ' read-out that refreshes only when the tag is reselected.
        AddStr("HiHi_DataQuality", "Quality", "The data quality Of the alarm limit value." + vbCrLf + "This status only updates when you first select the Tag." + vbCrLf + "To refresh click on another Tag then back to this one.", "Uncertain", ePropInputType.TextBlock)
        ' FENREVELSystem.configFilesDir is concatenated into the help text when this line runs.
        ' The directory shown is therefore whatever value it holds when the tab is built, and it
        ' does not follow later changes. Text is the preset file type.
        AddEnum(Of DataSourcesFile)("HiHi_ParameterSourceFile", "File Type", "Select the file type When the Data Source is set to File" + vbCrLf + "FileBinary: Reads value from binary file with the file name of the full tag path And parameter name And extension .bin located in the directory " + FENREVELSystem.configFilesDir + ". When value is written to Tag the file will be updated with New value." + vbCrLf + "FileText: Reads value from text file with the file name of the full tag path And parameter name And extension .txt located in the directory " + FENREVELSystem.configFilesDir + ". When value is written to Tag the file will be updated with New value." + vbCrLf + "FileXML: Reads value from xml file With the file name Of the full tag path And parameter name And extension .xml located In the directory " + FENREVELSystem.configFilesDir + ". When value is written To Tag the file will be updated With New value.", DataSourcesFile.Text, "Visible,HiHi_ParameterSource.File")
        AddEnum(Of DataSourcesTime)("HiHi_ParameterSourceTime", "Time Type", "The date/time value to read when the Data Source is Time. All Time values are read-only.", DataSourcesTime.Date_x_Time_x_String, "Visible,HiHi_ParameterSource.Time").Detail("Select the Date And time type When the Data Source is set to Time" + vbCrLf + "Year: The current year as an Integer. Value is read only." + vbCrLf + "Month: The current month as an Integer. Value is read only." + vbCrLf + "Day: The current day as an Integer. Value is read only." + vbCrLf + "Hour: The current hour as an Integer. Value is read only." + vbCrLf + "Minute: The current minute as an Integer. Value is read only." + vbCrLf + "Second: The current second as an Integer. Value is read only." + vbCrLf + "Seconds Today: The total number of seconds elapsed in the current day as an Integer. Value is read only." + vbCrLf + "Weekday: The current weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday." + vbCrLf + "Weekday Name: The current weekday as a String. Value is read only." + vbCrLf + "Date Time String: The current date And time as a String. Value is read only." + vbCrLf + "UTC Year: The current Universal Time Code year as an Integer. Value is read only." + vbCrLf + "UTC Month: The current Universal Time Code month as an Integer. Value is read only." + vbCrLf + "UTC Day: The current Universal Time Code day as an Integer. Value is read only." + vbCrLf + "UTC Hour: The current Universal Time Code hour as an Integer. Value is read only." + vbCrLf + "UTC Minute: The current Universal Time Code minute as an Integer. Value is read only." + vbCrLf + "UTC Second: The current Universal Time Code second as an Integer. Value is read only." + vbCrLf + "UTC Seconds Today: The total number of seconds elapsed in the current Universal Time Code day as an Integer. Value is read only." + vbCrLf + "UTC Weekday: The current Universal Time Code weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday." + vbCrLf + "UTC Weekday Name: The current Universal Time Code weekday as a String. Value is read only." + vbCrLf + "UTC Date Time String: The current Universal Time Code Date And time As a String. Value is read only.")

        ' This is shown only for the System source and defaults to CPU_x_Percent. The drive
        ' selector below depends on which counter is picked here.
        AddEnum(Of DataSourcesSystem)("HiHi_ParameterSourceSystem", "System Counter", "Select which system performance counter feeds this parameter when the Data Source is set to System. All System counters are read only; disk counters require a Drive selection.", DataSourcesSystem.CPU_x_Percent, "Visible,HiHi_ParameterSource.System")
        ' The parentheses make the System test apply to all four disk members together. For
        ' example, System with CPU_x_Percent leaves the OR group false and hides the drive. System
        ' with Disk_x_Free_x_Bytes shows it. DriveC is the preset.
        AddEnum(Of ClassParameterSystemTag.SystemDriveTypes)("HiHi_SystemDrive", "Drive", "Select the drive for the disk counter. Windows maps Drive C..Z to letters C:..Z:; Linux maps them in order to detected fixed mounts (see startup log).", ClassParameterSystemTag.SystemDriveTypes.DriveC, "Visible,HiHi_ParameterSource.System & (HiHi_ParameterSourceSystem.Disk_x_Free_x_Percent | HiHi_ParameterSourceSystem.Disk_x_Free_x_Bytes | HiHi_ParameterSourceSystem.Disk_x_Total_x_Bytes | HiHi_ParameterSourceSystem.Disk_x_Used_x_Percent)")
        ' The same text is passed as both label and help, with an empty default and TextBlock
        ' input. It appears only when Azure_x_IoT is selected, to show a notice in place of source
        ' fields.
        AddStr("HiHi_AzureLabel", "Azure IoT can only be set as a destination." + vbCrLf + "See: https://help.example/getting-started/getting-started-azure-iot-data-hub/", "", "Azure IoT can only be set as a destination." + vbCrLf + "See: https://help.example/getting-started/getting-started-azure-iot-data-hub/", ePropInputType.TextBlock, "Visible,HiHi_ParameterSource.Azure_x_IoT")

        ' This is visible for every source except the nine negated here, so any source not listed,
        ' including driver names added at run time, shows the selector. OPC_x_UA is not excluded
        ' here. A new built-in source that needs no driver must be added as another "&
        ' !HiHi_ParameterSource.X" term, and the similar exclusion lists below must be checked
        ' too.
        AddEnum("HiHi_DriverInterface", "Select Driver Interface", "Select the defined Driver Interface For the Data Source selected.", Nothing, "Visible,!HiHi_ParameterSource.Value & !HiHi_ParameterSource.Calculation & !HiHi_ParameterSource.Simulation & !HiHi_ParameterSource.File & !HiHi_ParameterSource.OPC & !HiHi_ParameterSource.Tag & !HiHi_ParameterSource.Time & !HiHi_ParameterSource.System & !HiHi_ParameterSource.UDP_x_Client_x_Tag")
        ' The driver lists are read while holding m_AllDriversConfig. This serialises this read
        ' with any other code that locks the same object, so the parallel lists are not read
        ' mid-change by such code.
        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
            For I = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList.Count - 1
                ' This is the driver's own visibility condition for property I. It is rewritten
                ' below so that its terms point at HiHi_-prefixed names in this tab.
                Dim sBindingString As String = OASUDI.m_UDIDriverSDK.AllTagUDIPropertyBindingList(I)
                ' An empty binding skips the rewrite and leaves sBindingString empty. The property
                ' then becomes visible purely on its driver being the selected source.
                If sBindingString <> "" Then
                    If sBindingString.StartsWith("Visible,") = True Then sBindingString = sBindingString.Remove(0, 8)
                    ' Spaces are turned into the "_+_" marker before splitting. Any space in the
                    ' binding therefore ends up inside the neighbouring term rather than being
                    ' dropped.
                    sBindingString = sBindingString.Replace(" ", "_+_")
                    '
                    ' To support VBProperty can only contain one & operator and no | operators
                    '
                    Dim sA() As String = sBindingString.Split("|")
                    sBindingString = " & "
                    ' This counts the |-separated groups already written. It decides whether a " |
                    ' " separator is needed and whether the outer parenthesis must be closed.
                    Dim iAOR As Integer = 0
                    For Each sAndBinding In sA
                        If iAOR = 0 AndAlso sA.GetLength(0) > 1 Then sBindingString += "("
                        ' Each group after the first is joined with " | ". Because the split was
                        ' on | first, & binds tighter than | in the rebuilt expression.
                        If iAOR > 0 Then sBindingString += " | "
                        ' Each OR group is split on & into its individual terms. A group with no &
                        ' yields one term.
                        Dim sB() As String = sAndBinding.Split("&")
                        Dim iBOR As Integer = 0
                        For Each sItem In sB
                            If iBOR = 0 AndAlso sB.GetLength(0) > 1 Then sBindingString += "("
                            If iBOR > 0 Then sBindingString += " & "
                            ' Each term is prefixed with "HiHi_", the driver name and a double
                            ' underscore. For example, term "Flag.IsChecked" of driver Drv becomes
                            ' "HiHi_Drv__Flag.IsChecked", so the term points at a name built the
                            ' same way from that driver's name.
                            sBindingString += "HiHi_" + OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(I) + "__" + sItem
                            iBOR += 1
                        Next
                        If iBOR > 1 Then sBindingString += ")"
                        iAOR += 1
                    Next
                    If iAOR > 1 Then sBindingString += ")"
                End If
                ' The property name is "HiHi_" plus the driver's property name, and the driver
                ' name is used directly as a HiHi_ParameterSource member in the visibility test.
                ' The input type list entry is converted with CType into ePropInputType. With an
                ' empty binding, the condition is just "Visible,HiHi_ParameterSource.<driver>".
                Dim CP As New BrateRa.ClassProperty("HiHi_" + OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(I), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDescList(I), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyHelpList(I), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyTypeList(I), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(I), CType(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyInputTypeList(I), ePropInputType), "Visible,HiHi_ParameterSource." + OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(I) + sBindingString, OASUDI.m_UDIDriverSDK.AllTagUDIPropertyUnitsList(I))
                ' This adds to m_TagProps directly instead of going through the Add helpers. The
                ' generated properties are therefore placed after the driver selector and before
                ' the UDP client field.
                m_TagProps.Add(CP)
            Next
        End SyncLock
        ' This is the Tag picker for the UDP_x_Client_x_Tag source. It is one of the sources
        ' excluded from the driver-interface properties above.
        AddStr("HiHi_UDPClientItem", "Tag", "The Tag In the broadcasting service To receive the value When Using one way UDP Broadcast feature.", ePropInputType.Tag, "Visible,HiHi_ParameterSource.UDP_x_Client_x_Tag")
        AddStr("HiHi_Calculation", "Calculation", "Edit the logic equation When the Data Source is set to Calculation.  See " + OEMSettings.OEM_Help_Web_Page + " Data Sources-Calculations For descriptions Of all functions.", ePropInputType.CalcBuilder, "Visible,HiHi_ParameterSource.Calculation")
        ' This is the Tag picker for the Tag source, separate from the UDP client one. Each shows
        ' only for its own source member.
        AddStr("HiHi_TagClientItem", "Tag", "Specify a local or remote Tag To receive the value from when the Data Source is set to Tag.", ePropInputType.Tag, "Visible,HiHi_ParameterSource.Tag")
        ' This is the item for the OPC source. Its companion settings (access path, enable tag,
        ' device read, update rate) follow further down under the OPC heading.
        AddStr("HiHi_OPCItem", "OPC Item", "Set the OPC Item from a classic OPC DA Server.", ePropInputType.OPCItem, "Visible,HiHi_ParameterSource.OPC")
        '
        ' Database
        '
        AddStr("HiHi_TableName", "Table or View", "The Table Name or View to use when Data Source is set to Database.", "", "Visible,HiHi_ParameterSource.Database")
        ' The table name field above stays visible either way. Checking this box only adds
        ' HiHi_TagForTableName, whose condition needs both the Database source and this box.
        AddBool("HiHi_UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.", False, "Visible,HiHi_ParameterSource.Database")
        AddStr("HiHi_TagForTableName", "", "The Tag and parameter that will specify the name of the Table of View when Set Table Name with Tag is enabled.", ePropInputType.Tag, "Visible,HiHi_ParameterSource.Database & HiHi_UseTagValueForTableName.IsChecked")
        ' This is the single column read or written for the Database source. Its type is chosen on
        ' the next line.
        AddStr("HiHi_FieldName", "Field Name", "The column name to read the value from or write the value to.", "", "Visible,HiHi_ParameterSource.Database")
        ' This is the column's data type for the Database source, preset to Double.
        AddEnum(Of DBFieldTypes)("HiHi_FieldDataType", "Field Data Type", "The data type of the field.", DBFieldTypes.Double, "Visible,HiHi_ParameterSource.Database")
        ' By its help text, writes update every row that matches. A Where String matching many
        ' rows therefore changes all of them on a write.
        AddStr("HiHi_WhereString", "Where String", "The filter condition to specify which row to read and update.  When writing values all row matching where statement will be updated.", "", "Visible,HiHi_ParameterSource.Database")
        ' Like the table-name toggle, this adds the tag field below without hiding the fixed Where
        ' String.
        AddBool("HiHi_UseTagValueForWhereString", "Set Where String with Tag -->", "When enabled the Where String can be dynamically set with a Tag Parameter value.", False, "Visible,HiHi_ParameterSource.Database")
        AddStr("HiHi_TagForWhereString", "", "The Tag and parameter that will specify the Where String when Set Where String with Tag is enabled.", ePropInputType.Tag, "Visible,HiHi_ParameterSource.Database & HiHi_UseTagValueForWhereString.IsChecked")
        ' By its help text, reads take the first record in this order. This is how a Where String
        ' that matches several rows picks one on read.
        AddStr("HiHi_OrderByString", "Order By String", "The condition order the records to use top 1 when reading.", "", "Visible,HiHi_ParameterSource.Database")
        AddBool("HiHi_UseTagValueForOrderByString", "Set Order By String with Tag -->", "When enabled the Order By String can be dynamically set with a Tag Parameter value.", False, "Visible,HiHi_ParameterSource.Database")
        AddStr("HiHi_TagForOrderByString", "", "The Tag and parameter that will specify the Order By String when Set Order By String with Tag is enabled.", ePropInputType.Tag, "Visible,HiHi_ParameterSource.Database & HiHi_UseTagValueForOrderByString.IsChecked")
        '
        ' Modbus
        '
        AddInt16("HiHi_ModbusDeviceAddress", "Device Address", "Set the Modbus Device Address.", 1, ePropInputType.Universal, "Visible,HiHi_ParameterSource.Modbus")
        AddEnum(Of ModbusMemoryTypes)("HiHi_ModbusMemoryType", "Memory Type -->", "Set the Modbus Memory Type", ModbusMemoryTypes.Holding_x_Register, "Visible,HiHi_ParameterSource.Modbus")
        ' The default of 1 pairs with HiHi_ModbusZeroBasedAddressing, which defaults to True.
        ' Following the help texts, Holding Register with address 1 is the 40,000 point in this
        ' help's terms, and 1 is sent to the device as 0 after the subtraction.
        AddInt("HiHi_ModbusAddress", "Address", "Modbus address of point.  Use Zero Based Addressing to offset the address by 1." + vbCrLf + "The Memory Type selected will automatically add the necessary base address.  For example to address 40,000 set the Memory Type to Holding Register and the Address as 1." + vbCrLf + "Extended Addressing is also supported", 1, ePropInputType.Universal, "Visible,HiHi_ParameterSource.Modbus")
        ' The data type picked here controls two later fields. Bit position appears only for the
        ' *_As_Boolean types, and word count appears only for StringType.
        AddEnum(Of ModbusDataTypes)("HiHi_ModbusDataType", "Modbus Data Type", "How the raw Modbus register bytes are interpreted for this point - integer, floating point, boolean, or string.", ModbusDataTypes.Int16, "Visible,HiHi_ParameterSource.Modbus")
        ' This is visible only for the three *_As_Boolean members. The parentheses keep the Modbus
        ' test applied to all three.
        AddInt("HiHi_ModbusBitPosition", "Bit Position -->", "Bit position within Integer.", 0, ePropInputType.Universal, "Visible,HiHi_ParameterSource.Modbus & (HiHi_ModbusDataType.Int16_x_As_x_Boolean | HiHi_ModbusDataType.Int32_x_As_x_Boolean | HiHi_ModbusDataType.Int64_x_As_x_Boolean)")
        ' This shows only for StringType and defaults to 2 words.
        AddInt("HiHi_ModbusNumberOfWordsForString", "Number Of Words", "The length Of the Modbus String When the Modbus Data Type is set to String.", 2, ePropInputType.Universal, "Visible,HiHi_ParameterSource.Modbus & HiHi_ModbusDataType.StringType")
        AddBool("HiHi_ModbusZeroBasedAddressing", "Zero Based Address -->", "When enabled subtracts 1 from address before communicating To device.", True, "Visible,HiHi_ParameterSource.Modbus")
        ' The three byte-order flags on this and the next two lines are independent checkboxes
        ' with no visibility links between them. Each defaults to False.
        AddBool("HiHi_ModbusLittleEndian", "Little-Endian -->", "Reverse word order for 64 bit values.", False, "Visible,HiHi_ParameterSource.Modbus")
        AddBool("HiHi_ModbusWordSwap", "Word Swap -->", "Swaps Modbus words.", False, "Visible,HiHi_ParameterSource.Modbus")
        AddBool("HiHi_ModbusByteSwap", "Byte Swap", "Swaps Modbus bytes.", False, "Visible,HiHi_ParameterSource.Modbus")
        ' This is shown only for the two register memory types, with a preset of 125 words.
        AddInt("HiHi_ModbusMaxWordsPerPacket", "Max Words per Packet", "The maximum number of words per packet.", 125, ePropInputType.Universal, "Visible,HiHi_ParameterSource.Modbus & (HiHi_ModbusMemoryType.Holding_x_Register | HiHi_ModbusMemoryType.Input_x_Register)")
        ' This is shown only for the coil and status memory types, with a preset of 2000 bits. For
        ' any of the four memory types named on these two lines, exactly one of the two limits
        ' appears.
        AddInt("HiHi_ModbusMaxBitsPerPacket", "Max Bits per Packet", "The maximum number of bits per packet.", 2000, ePropInputType.Universal, "Visible,HiHi_ParameterSource.Modbus & (HiHi_ModbusMemoryType.Coil_x_Status | HiHi_ModbusMemoryType.Input_x_Status)")
        '
        ' Allen Bradley
        '
        AddStr("HiHi_ABAddress", "Address", "The Allen Bradley variable address.", ePropInputType.ABAddress, "Visible,HiHi_ParameterSource.AB_x_Logix | HiHi_ParameterSource.AB_x_Smart | HiHi_ParameterSource.AB_x_Classic")
        ' This is shown for AB_x_Logix and AB_x_Smart but not AB_x_Classic, although the address
        ' above and the array length below include Classic. AUTO is the preset.
        AddEnum(Of ABLogixDataTypes)("HiHi_ABLogixDataType", "AB Data Type", "Set the Data Type For AB Logix.  Use AUTO If you are uncertain Of your data type.", ABLogixDataTypes.AUTO, "Visible,HiHi_ParameterSource.AB_x_Logix | HiHi_ParameterSource.AB_x_Smart")
        '
        ' Siemens
        '
        AddStr("HiHi_SiemensAddress", "Address", "The Siemens variable address.  See " + OEMSettings.OEM_Help_Web_Page + "Data Sources-Siemens-Siemens Address Syntax For address syntax.", "Visible,HiHi_ParameterSource.Siemens")
        ' The data type chosen here shows the string length below when set to String. Int16 is the
        ' preset.
        AddEnum(Of SiemensDataTypes)("HiHi_SiemensDataType", "Siemens Data Type -->", "Set the Data Type For Siemens.", SiemensDataTypes.Int16, "Visible,HiHi_ParameterSource.Siemens")
        ' This shows only when the Siemens source and the String data type are both selected. The
        ' preset length is 254.
        AddInt("HiHi_SiemensStringLength", "String Length -->", "The length Of the Siemens String When the Siemens Data Type is set to String.", 254, ePropInputType.Universal, "Visible,HiHi_ParameterSource.Siemens & HiHi_SiemensDataType.String")
        ' One HiHi_ArrayLength is shared by the Siemens source and all three AB sources, rather
        ' than one per source. It defaults to 1.
        AddInt("HiHi_ArrayLength", "Array Length", "The length Of the Array.", 1, ePropInputType.Universal, "Visible,HiHi_ParameterSource.Siemens | HiHi_ParameterSource.AB_x_Logix | HiHi_ParameterSource.AB_x_Smart | HiHi_ParameterSource.AB_x_Classic")
        '
        ' CANBus
        '
        AddEnum(Of CANBusBlockTypes)("HiHi_CANBusBlockType", "Block Type -->", "Set the Block Type For CANBus.", CANBusBlockTypes.Binary, "Visible,HiHi_ParameterSource.CANBus")
        ' This is the CANBus block number, with a preset of 0. It shows only for the CANBus
        ' source.
        AddInt("HiHi_CANBusBlockNumber", "Block Number -->", "Set the CANBus Block Number.", 0, ePropInputType.Universal, "Visible,HiHi_ParameterSource.CANBus")
        ' This is the CANBus index, with a preset of 1. It shows only for the CANBus source.
        AddInt("HiHi_CANBusIndex", "Index", "Set the CANBus Index.", 1, ePropInputType.Universal, "Visible,HiHi_ParameterSource.CANBus")
        '
        ' SNMP
        '
        AddStr("HiHi_SNMPOid", "OID", "Numeric object identifier to read, e.g. 1.3.6.1.2.1.1.3.0 (sysUpTime). Scalar objects end in .0; table cells end in the row index. MIB names are not supported.", "", ePropInputType.SNMPOid, "Visible,HiHi_ParameterSource.SNMP")
        ' This applies only to writes. The OID above uses its own SNMPOid input type, and Auto is
        ' the preset here.
        AddEnum(Of SNMPValueTypes)("HiHi_SNMPWriteType", "Write Type", "SNMP type used when this parameter is written. Auto uses the type the agent last returned for the OID, which is right for almost every writable object.", SNMPValueTypes.Auto, "Visible,HiHi_ParameterSource.SNMP")
        '
        ' Kafka, MQTT and Sparkplug B
        '
        AddStr("HiHi_KafkaTopic", "Topic", "The Kafka topic that supplies this parameter's value when the Data Source is Kafka.", "", "Visible,HiHi_ParameterSource.Kafka")
        ' The four Sparkplug_x_B identifiers on this and the next three lines share one visibility
        ' test and all default to empty strings.
        AddStr("HiHi_SpBClientGroupID", "Client Group ID", "Sparkplug B Client Group ID.", "", "Visible,HiHi_ParameterSource.Sparkplug_x_B")
        AddStr("HiHi_SpBClientEdgeNodeID", "Client Edge Node ID", "Sparkplug B Client Edge Node ID.", "", "Visible,HiHi_ParameterSource.Sparkplug_x_B")
        AddStr("HiHi_SpBClientDeviceID", "Client Device ID", "Sparkplug B Client Device ID.", "", "Visible,HiHi_ParameterSource.Sparkplug_x_B")
        AddStr("HiHi_SpBClientMetricName", "Client Metric Name", "Sparkplug B Client Metric Name.", "", "Visible,HiHi_ParameterSource.Sparkplug_x_B")
        ' This is the MQTT topic. It is kept separate from the Kafka topic above and the AWS topic
        ' below, each shown only for its own source.
        AddStr("HiHi_MQTTTopic", "Topic", "The MQTT topic this parameter subscribes to for its value when the Data Source is MQTT.", "", "Visible,HiHi_ParameterSource.MQTT")
        ' This is the QoS for the MQTT source only, preset to AtMostOnce. The Sparkplug_x_B fields
        ' have no QoS choice here.
        AddEnum(Of QosTypes)("HiHi_MQTTQoS", "Quality Of Service", "MQTT Quality Of Service.", QosTypes.AtMostOnce, "Visible,HiHi_ParameterSource.MQTT")
        ' This is shared by MQTT and Sparkplug_x_B through the | in its condition. The final
        ' "Seconds" argument supplies the units. Its default is 0.
        AddInt("HiHi_MQTTTopicTimeout", "Topic Timeout", "MQTT Topic Timeout.", 0, ePropInputType.Universal, "Visible,HiHi_ParameterSource.MQTT | HiHi_ParameterSource.Sparkplug_x_B", "Seconds")
        ' The two include flags on this line and the next apply to MQTT only, not to
        ' Sparkplug_x_B, and both default to False.
        AddBool("HiHi_MQTTIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the MQTT data.", False, "Visible,HiHi_ParameterSource.MQTT")
        AddBool("HiHi_MQTTIncludeQuality", "Include Quality", "Include the quality In the MQTT data.", False, "Visible,HiHi_ParameterSource.MQTT")
        '
        ' AWS IoT Gateway
        '
        AddStr("HiHi_AWSIoTGatewayTopic", "Topic", "AWS IoT Gateway Topic.", "", "Visible,HiHi_ParameterSource.AWS_x_IoT_x_Gateway")
        ' This mirrors the MQTT timeout for the AWS_x_IoT_x_Gateway source, with the same 0
        ' default and "Seconds" units.
        AddInt("HiHi_AWSIoTGatewayTopicTimeout", "Topic Timeout", "AWS IoT Gateway Topic Timeout.", 0, ePropInputType.Universal, "Visible,HiHi_ParameterSource.AWS_x_IoT_x_Gateway", "Seconds")
        ' The two include flags on this line and the next mirror the MQTT ones, but apply only to
        ' AWS_x_IoT_x_Gateway.
        AddBool("HiHi_AWSIoTGatewayIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the AWS IoT Gateway data.", False, "Visible,HiHi_ParameterSource.AWS_x_IoT_x_Gateway")
        AddBool("HiHi_AWSIoTGatewayIncludeQuality", "Include Quality", "Include the quality In the AWS IoT Gateway data.", False, "Visible,HiHi_ParameterSource.AWS_x_IoT_x_Gateway")
        '
        ' OPC (Classic DA)
        '
        AddStr("HiHi_OPCAccessPath", "Access Path", "Set the OPC Access Path from a classic OPC DA Server.  Most OPC Servers Do Not require an Access Path.  It is very rare that the OPC Server needs this Property.", "", "Visible,HiHi_ParameterSource.OPC")
        ' Checking this reveals HiHi_OPCEnableCommTag on the next line. Both it and the OPC
        ' device-read pair are specific to the OPC source, while the driver-interface equivalents
        ' come later.
        AddBool("HiHi_OPCEnableComm", "Enable by Tag -->", "Enable Or Disable OPC Classic communications based On a Tag.  When the value Of the Tag defined is True the communications To the OPC Item is enabled, When False it is disabled.", False, "Visible,HiHi_ParameterSource.OPC")
        ' This field shows only when the OPC source is selected and the Enable by Tag box above is
        ' checked.
        AddStr("HiHi_OPCEnableCommTag", "", "The Tag that will enable Or disable communications To the OPC Item When the Enable by Tag Property is enabled.", ePropInputType.Tag, "Visible,HiHi_ParameterSource.OPC & HiHi_OPCEnableComm.IsChecked")
        ' Checking this hides HiHi_OPCUpdateRate, whose condition includes
        ' !HiHi_EnableDeviceRead.IsChecked, and shows the trigger tag below. Only one of the two
        ' read modes is offered.
        AddBool("HiHi_EnableDeviceRead", "Device Read -->", "When enabled the Tag defined For the Device Read will control communications To only read the OPC Item With a SyncRead When the tag transitions from False To True.  Normal asynchronous communications is disabled If this Property is enabled.", False, "Visible,HiHi_ParameterSource.OPC")
        ' This is the trigger tag for the OPC device read, shown only when the device-read box
        ' above is checked.
        AddStr("HiHi_DeviceReadTag", "", "The Tag that will cause a syncread To the OPC Item When the value transitions from False To True.", ePropInputType.Tag, "Visible,HiHi_ParameterSource.OPC & HiHi_EnableDeviceRead.IsChecked")
        ' This defaults to 1 second. By its help text, each distinct rate creates its own server
        ' group, so varying rates across tags increases the group count.
        AddDouble("HiHi_OPCUpdateRate", "OPC Update Rate -->", "OPC Update Rate.  Each unique rate creates an individual Group In the Server for subscription.", 1, "Visible,HiHi_ParameterSource.OPC & !HiHi_EnableDeviceRead.IsChecked", "Seconds")
        '
        ' UA
        '
        AddEnum(Of OPCUAIDTypes)("HiHi_OPCUAIdType", "IdType", "OPC UA Id Type.", OPCUAIDTypes.String, "Visible,HiHi_ParameterSource.OPC_x_UA")
        ' This uses the OPCUANode input type. It is entered together with the id type above and
        ' the namespace below.
        AddStr("HiHi_OPCUANodeID", "NodeId", "OPC UA NodeId.", ePropInputType.OPCUANode, "Visible,HiHi_ParameterSource.OPC_x_UA")
        AddStr("HiHi_OPCUANamespace", "Namespace", "OPC UA Namespace.", "", "Visible,HiHi_ParameterSource.OPC_x_UA")
        AddBool("HiHi_OPCUARegisterNodeID", "Register NodeId", "Registers the NodeId with the server for optimized reading and writing with reduced packet size in OPC UA communications.", False, "Visible,HiHi_ParameterSource.OPC_x_UA")
        ' This is an unsigned 32-bit value preset to 1.
        AddUInt32("HiHi_OPCUAQueueSize", "Queue Size", "Queue Size for OPC UA Node.", 1, "Visible,HiHi_ParameterSource.OPC_x_UA")
        AddBool("HiHi_OPCUADiscardOldest", "Discard Oldest", "Discard Oldest for OPC UA Node.", True, "Visible,HiHi_ParameterSource.OPC_x_UA")
        ' The preset here is -1 rather than a positive interval, with "Seconds" as units.
        AddDouble("HiHi_OPCUASamplingInterval", "Sampling Interval", "Sampling Interval for OPC UA Node.", -1, "Visible,HiHi_ParameterSource.OPC_x_UA", "Seconds")
        ' This is the data change trigger for the OPC_x_UA source, preset to StatusValue.
        AddEnum(Of OPCUADataChangeTriggerTypes)("HiHi_OPCUADataChangeTrigger", "Data Change Trigger", "Data Change Trigger type for OPC UA Node.", OPCUADataChangeTriggerTypes.StatusValue, "Visible,HiHi_ParameterSource.OPC_x_UA")
        AddEnum(Of OPCUADeadbandTypes)("HiHi_OPCUADeadbandType", "Deadband Type", "Deadband Type for OPC UA Node.", OPCUADeadbandTypes.None, "Visible,HiHi_ParameterSource.OPC_x_UA")
        ' This is hidden while the deadband type is None, so the 0 default only matters once
        ' another type is picked.
        AddDouble("HiHi_OPCUADeadband", "Deadband", "Deadband for OPC UA Node.", 0, "Visible,HiHi_ParameterSource.OPC_x_UA & !HiHi_OPCUADeadbandType.None")
        '
        ' Driver Interface
        '
        AddDouble("HiHi_DriverInterfacePollingRate", "Polling Rate -->", "Polling rate for Driver Interface item.", 1, "Visible,!HiHi_ParameterSource.Value & !HiHi_ParameterSource.Calculation & !HiHi_ParameterSource.Simulation & !HiHi_ParameterSource.File & !HiHi_ParameterSource.OPC & !HiHi_ParameterSource.OPC_x_UA & !HiHi_ParameterSource.Tag & !HiHi_ParameterSource.Time & !HiHi_ParameterSource.System & !HiHi_ParameterSource.UDP_x_Client_x_Tag & !HiHi_ParameterSource.CANBus & !HiHi_ParameterSource.MQTT & !HiHi_ParameterSource.Sparkplug_x_B & !HiHi_ParameterSource.Sparkplug_x_B & !HiHi_ParameterSource.Kafka & !HiHi_ParameterSource.Azure_x_IoT & !HiHi_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")
        AddDouble("HiHi_DriverInterfacePublishingInterval", "Publishing Interval -->", "Publishing interval for OPC UA item.", 1, "Visible,HiHi_ParameterSource.OPC_x_UA & !HiHi_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")
        ' This exclusion list differs from the polling one: OPC_x_UA, MQTT, Sparkplug_x_B and
        ' Kafka are not excluded. Those sources can therefore be enabled by tag even though they
        ' have no polling rate.
        AddBool("HiHi_DriverInterfaceEnableComm", "Enable by Tag -->", "Enable or Disable communications based on a Tag.  When the value of the Tag defined is true the communications to the Item is enabled, when false it is disabled.", False, "Visible,!HiHi_ParameterSource.Value & !HiHi_ParameterSource.Calculation & !HiHi_ParameterSource.Simulation & !HiHi_ParameterSource.File & !HiHi_ParameterSource.OPC & !HiHi_ParameterSource.Tag & !HiHi_ParameterSource.Time & !HiHi_ParameterSource.System & !HiHi_ParameterSource.UDP_x_Client_x_Tag & !HiHi_ParameterSource.Azure_x_IoT & !HiHi_ParameterSource.CANBus")
        ' This repeats the exclusions of the checkbox above and also requires it to be checked, so
        ' the tag field never appears without its checkbox.
        AddStr("HiHi_DriverInterfaceEnableCommTag", "", "The Tag that will enable or disable communications to the OPC Item when the Enable by Tag property is enabled.", ePropInputType.Tag, "Visible,!HiHi_ParameterSource.Value & !HiHi_ParameterSource.Calculation & !HiHi_ParameterSource.Simulation & !HiHi_ParameterSource.File & !HiHi_ParameterSource.OPC & !HiHi_ParameterSource.Tag & !HiHi_ParameterSource.Time & !HiHi_ParameterSource.System & !HiHi_ParameterSource.UDP_x_Client_x_Tag  & !HiHi_ParameterSource.CANBus & !HiHi_ParameterSource.Azure_x_IoT & HiHi_DriverInterfaceEnableComm.IsChecked")
        ' This also excludes MQTT, Sparkplug_x_B and Kafka, unlike the enable-by-tag checkbox.
        ' Checking it hides both the polling rate and the UA publishing interval.
        AddBool("HiHi_DriverInterfaceEnableDeviceRead", "Device Read -->", "When enabled the Tag defined for the Device Read will control communications to only read the item with when the tag transitions from false to true.  Normal polling communications is disabled if this property is enabled.", False, "Visible,!HiHi_ParameterSource.Value & !HiHi_ParameterSource.Calculation & !HiHi_ParameterSource.Simulation & !HiHi_ParameterSource.File & !HiHi_ParameterSource.OPC & !HiHi_ParameterSource.Tag & !HiHi_ParameterSource.Time & !HiHi_ParameterSource.System & !HiHi_ParameterSource.UDP_x_Client_x_Tag & !HiHi_ParameterSource.Azure_x_IoT & !HiHi_ParameterSource.CANBus & !HiHi_ParameterSource.MQTT & !HiHi_ParameterSource.Sparkplug_x_B & !HiHi_ParameterSource.Kafka")
        ' This needs the same source exclusions as the checkbox above plus the box being checked.
        ' Editing one exclusion list without the other makes the tag field and its checkbox
        ' disagree.
        AddStr("HiHi_DriverInterfaceDeviceReadTag", "", "The Tag that will cause a read for the item when the value transitions from false to true if Device Read is enabled.", ePropInputType.Tag, "Visible,!HiHi_ParameterSource.Value & !HiHi_ParameterSource.Calculation & !HiHi_ParameterSource.Simulation & !HiHi_ParameterSource.File & !HiHi_ParameterSource.OPC & !HiHi_ParameterSource.Tag & !HiHi_ParameterSource.Time & !HiHi_ParameterSource.System & !HiHi_ParameterSource.UDP_x_Client_x_Tag & !HiHi_ParameterSource.CANBus & !HiHi_ParameterSource.Azure_x_IoT & !HiHi_ParameterSource.MQTT & !HiHi_ParameterSource.Sparkplug_x_B & !HiHi_ParameterSource.Kafka & HiHi_DriverInterfaceEnableDeviceRead.IsChecked")
        '
        ' Simulation
        '
        AddEnum(Of SimulationTypes)("HiHi_SimulationType", "Simulation Type", "Ramp will increment in value from 0 to 99." + vbCrLf + "Sine will change value from -1 to 1 based on the time each 60 seconds." + vbCrLf + "Random will result in a random number with a range of 0 to 99" + vbCrLf + "Toggle will transition between true and false", SimulationTypes.Ramp, "Visible,HiHi_ParameterSource.Simulation")
        ' This is the simulation rate, shown only for the Simulation source and preset to 1
        ' second.
        AddDouble("HiHi_SimulationRate", "Simulation Rate", "The rate of value changing for Simulation data.", 1, "Visible,HiHi_ParameterSource.Simulation", "Seconds")

        ' This is hidden for Value and File. Following the help formula with gain 2 and offset 10,
        ' a raw 50 reads as 50*2+10 = 110, and writing 110 sends (110-10)/2 = 50.
        AddDouble("HiHi_Gain", "Gain -->", "The Gain is a multiplier to the raw incoming value except when the Data Source is Value:" + vbCrLf + "Value = Raw Value * Gain + Offset" + vbCrLf + "When writing to an item the calculation is reversed:" + vbCrLf + "Output Value = (Value - Offset) / Gain", 1, "Visible,!HiHi_ParameterSource.Value & !HiHi_ParameterSource.File")
        ' The defaults of gain 1 and offset 0 make the help formula an identity: Raw Value * 1 + 0
        ' leaves every value unchanged until either is edited.
        AddDouble("HiHi_Offset", "Offset", "The Offset is an addition to the raw incoming value except when the Data Source is Value:" + vbCrLf + "Value = Raw Value * Gain + Offset" + vbCrLf + "When writing to an item the calculation is reversed:" + vbCrLf + "Output Value = (Value - Offset) / Gain", 0, "Visible,!HiHi_ParameterSource.Value & !HiHi_ParameterSource.File")
        '
        ' Alarm Limit
        '
        AddDouble("HiHi_Value", "High High Limit -->", "The High High Limit when Data Source is set to Value.", 100, "Visible,HiHi_ParameterSource.Value")
        ' This has no visibility expression, so the deadband applies to every source. The default
        ' of 0 adds no margin.
        AddDouble("HiHi_AlarmDeadband", "Deadband", "The amount that the value must be within the limit before the alarm condition is cleared.", 0)
        ' The default is Double.MaxValue, which no finite value can exceed. The out-of-range
        ' cutoff therefore has no effect until it is lowered.
        AddDouble("HiHi_OutOfRange", "Out of Range", "When the value goes above the Out of Range value the alarm limit is not evaluated and the alarm is disabled.", Double.MaxValue)
        ' This is hidden for sources whose help describes them as read only or fed from elsewhere:
        ' Calculation, Tag, Time, System, Simulation, UDP_x_Client_x_Tag and Sparkplug_x_B.
        AddBool("HiHi_ReadOnlyValue", "Read Only", "When enabled the value of the parameter cannot be written to.", False, "Visible,!HiHi_ParameterSource.Calculation & !HiHi_ParameterSource.Tag & !HiHi_ParameterSource.Time & !HiHi_ParameterSource.System & !HiHi_ParameterSource.Simulation & !HiHi_ParameterSource.UDP_x_Client_x_Tag & !HiHi_ParameterSource.Sparkplug_x_B")
        ' Checking this reveals the start and end dates below. It defaults to False, so no date
        ' window is active on a new tag.
        AddBool("HiHi_DateRangeDisable", "Date Disable -->", "Disable the alarm between a Start date and End date.", False)
        ' The start date has an empty help string. The explanation is carried by the end date on
        ' the next line, and both share the same visibility test.
        AddDate("HiHi_DateRangeDisableStart", "Start: -->", "", "Visible,HiHi_DateRangeDisable.IsChecked")
        AddDate("HiHi_DateRangeDisableEnd", "End:", "The alarm will be disabled between the 2 dates specified.", "Visible,HiHi_DateRangeDisable.IsChecked")
        ' Checking this reveals the four hour and minute fields below. It is independent of the
        ' date window above, so either or both can be set.
        AddBool("HiHi_DailyTimeRangeDisable", "Daily Disable -->", "Disable the alarm daily between the Start Hour and Minute and the End Hour and Minute.", False)
        ' All four time parts on this and the next three lines default to 0, so the window starts
        ' as 00:00 to 00:00. AddInt is given no range here, so values outside 0-23 or 0-59 are not
        ' blocked by these calls.
        AddInt("HiHi_DailyTimeRangeDisableStartHour", "-->", "", 0, ePropInputType.Universal, "Visible,HiHi_DailyTimeRangeDisable.IsChecked")
        AddInt("HiHi_DailyTimeRangeDisableStartMinute", ": -->", "", 0, ePropInputType.Universal, "Visible,HiHi_DailyTimeRangeDisable.IsChecked")
        AddInt("HiHi_DailyTimeRangeDisableEndHour", "to -->", "", 0, ePropInputType.Universal, "Visible,HiHi_DailyTimeRangeDisable.IsChecked")
        AddInt("HiHi_DailyTimeRangeDisableEndMinute", ":", "The alarm will be disabled between the 2 times specified in hours and minutes.", 0, ePropInputType.Universal, "Visible,HiHi_DailyTimeRangeDisable.IsChecked")
        '
        ' Alarm Text and Alerts
        '
        AddStr("HiHi_Desc", "Alarm Text", "Alarm text to use for Alarm Logging, Alarm Notfication, and .NET and Web Alarm interface." + vbCrLf + "The Alarm Text can be fixed or dynamic with the Dynamic Alarm Text attribute.", "")
        ' The type chosen here picks which companion field appears. Static_x_Alarm_x_Text, the
        ' preset, shows neither the tag field nor the calculation field.
        AddEnum(Of DynamicAlarmTextTypes)("HiHi_SetAlarmTextType", "Alarm Text Type", "The Alarm Text of an alarm message can be dynamic based on other Tag values." + vbCrLf + "The following options can be used for changing the Alarm Text" + vbCrLf + "Static Alarm Text: No change to the alarm text is performed, the default Alarm Text is used." + vbCrLf + "Prepend Alarm Text: Adds the value of the dynamic alarm text tag ahead of the base Alarm Text." + vbCrLf + "Overwrite Alarm Text: Replaces the alarm text entirely with the value of the dynamic alarm text tag." + vbCrLf + "Append Alarm Text: Appends the value of the dynamic alarm text after the base Alarm Text." + vbCrLf + "Calculation: The alarm text is replaced with the result of a Calculation." + vbCrLf + "When the alarm occurs the current value of the alarm message is locked for that instance of the alarm so when it is acknowledged or it clears the message is the same for all states.", DynamicAlarmTextTypes.Static_x_Alarm_x_Text)
        ' This is shown for the three tag-based text types. It is hidden for the Static and
        ' Calculation types, which use no tag.
        AddStr("HiHi_SetAlarmTextTag", "Dynamic Text Tag", "Set the Tag that will contain the string value to update the alarm text.", ePropInputType.Tag, "Visible,HiHi_SetAlarmTextType.Preset_x_Alarm_x_Text | HiHi_SetAlarmTextType.Overwrite_x_Alarm_x_Text | HiHi_SetAlarmTextType.Append_x_Alarm_x_Text")
        AddStr("HiHi_SetAlarmTextCalculation", "Calculation", "Edit the logic equation when the Dyanmic Alarm Text is set to Calculation.  See " + OEMSettings.OEM_Help_Web_Page + " Data Sources-Calculations For descriptions Of all functions.", ePropInputType.CalcBuilder, "Visible,HiHi_SetAlarmTextType.Calculation")
        ' AddEnum is called with Nothing as the default, so no group is preselected. By its help
        ' text, a new group name can be typed as well as chosen.
        AddEnum("HiHi_AlarmGroup", "Group -->", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. Simply enter the new alarm group or select from the existing list of groups.  OPC, System, and Tag Client are default alarm groups used to identify system and communication alarms.", Nothing)
        ' The priority field has no visibility expression. Its help gives 0 to 2,147,483,647, the
        ' non-negative Int32 range, though this call sets no bound.
        AddInt("HiHi_AlarmPriority", "Priority", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. The valid range is from 0 to 2,147,483,647.", 0, ePropInputType.Universal)
        ' The empty visibility string keeps the field always shown. It is passed so the positional
        ' "Seconds" units argument can follow, and Detail is chained for the longer note.
        AddInt("HiHi_AlarmDelayTime", "Time Delay", "The time delay in seconds that the alarm condition must remain active before the alarm is posted as an active alarm. The date and time when the alarm first became active is used as the alarm date and time, not the date and time it was posted as an active alarm.", 0, ePropInputType.Universal, "", "Seconds").Detail("If you would Like the AlarmStatus parameter To be set immediately and not wait for the Time Delay use Configure-Options to set Update Alarm Status Immediately without Alarm Time Delay.")
        ' This defaults to False. Its help describes a switch from acknowledged alarms to one-off
        ' events on reaching the limit.
        AddBool("HiHi_LogAsEvent", "Log As Event", "When the Value reaches the alarm limit the event will not be indicated and recorded as an alarm with acknowledge state, but instead as an event that just records the one instance of when it reaches the alarm limit.", False)
        ' This is a whole number of hours, so offsets that are not whole hours cannot be entered
        ' here.
        AddInt("HiHi_TimeStampOffsetHours", "Time Stamp Offset", "The amount of time to offset the alarm timestamp to match a particular time zone.  If you prefer to use Universal Time Code enable the property Use UTC Timestamp under Configure-Options-Time.", 0, ePropInputType.Universal, "", "Hours")
        ' Units are shown for both the limit and the value. They are independent of the units
        ' strings passed as final arguments elsewhere in this method.
        AddStr("HiHi_Units", "Units", "Engineering Units of the alarm limit and value.", "")
        ' This uses File input and has no visibility expression.
        AddStr("HiHi_Document", "Document", "The document path that is included in an alarm message.", ePropInputType.File)
        '
        ' Trending parameters
        '
        AddBool("HiHi_IsTrendPoint", "Trend Point", "Enable Trend Point to have the Parameter available for trending from " + OEMSettings.OEM_Short_Product_Name + " Trend .NET and " + OEMSettings.OEM_Short_Product_Name + " Web Trend.   You can data log a Parameter value without trending the point If desired.", False)
        ' The two range values on this line and the next serve both as trend axis defaults and,
        ' when HiHi_LimitWrites is checked, as write bounds. The defaults are 0 to 100.
        AddDouble("HiHi_HighRange", "High Range -->", "The Default Y Axis Range High For a trend pen and the high limit when Limit Writes is enabled.", 100)
        AddDouble("HiHi_LowRange", "Low Range", "The Default Y Axis Range Low For a trend pen and the low limit when Limit Writes is enabled.", 0)
        ' This has no visibility test, so it can be checked even while Read Only is set.
        AddBool("HiHi_LimitWrites", "Limit Writes within Range", "Limit writes from users and clients within the High Range and Low Range.", False)
        '
        ' Quality and Source Behavior
        '
        AddEnum(Of SourceWhenBadTypes)("HiHi_SourceValuesOnBadQuality", "Source When Bad -->", "Allows the value And data quality to be overridden when the value quality is bad." + vbCrLf + "The following are the four (4) available options for Source When Bad:" + vbCrLf + "Normal Bad Quality: When the data source is bad quality the result is bad quality. With Calculations any one of the source tags in the calculation being bad quality will cause the result to be bad quality." + vbCrLf + "Set Sources To Default Value: When the data source quality is bad the source value is overridden to be what is set as Default Value with the data type of Default Value Type. With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set to the Default Value when its individual data quality is bad. This will result in the calculation performing the equation with the remaining actual values with tags with good quality and overriding the values for the tags that are bad quality." + vbCrLf + "Hold Sources To Last Good Value:  When the data sources quality changes to bad quality the last good value will be used as the data source.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be held with its last good value when its individual data quality is bad. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with each individual tags last good quality." + vbCrLf + "Set Sources To Tag Value: When the data sources quality is bad the value from another " + OEMSettings.OEM_Product_Name + " Tag will be used.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set from the other Tag value. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with the assigned tag's value.", SourceWhenBadTypes.Normal_x_Bad_x_Quality, "Visible,!HiHi_ParameterSource.Time & !HiHi_ParameterSource.System & !HiHi_ParameterSource.Simulation")
        ' This is shown only for the OPC source when Source When Bad is anything but
        ' Normal_x_Bad_x_Quality. It defaults to True, so once a substitute option is picked the
        ' override is on unless cleared.
        AddBool("HiHi_OverrideOPCQualityOnBadQuality", "Override OPC Quality When Bad", "Forces good OPC quality onto the OPC Systems.NET OPC Server output when Source When Bad is set to anything other than Normal Bad Quality and the Data Source is an OPC Item.", True, "Visible,HiHi_ParameterSource.OPC & !HiHi_SourceValuesOnBadQuality.Normal_x_Bad_x_Quality").Detail("Forces the OPC Quality that is passed onto the OPC Systems.NET OPC Server to good quality when the Data Source When Bad Quality is set to something other than the default of Normal Bad Quality and the Data Source is set to an OPC Item.")
        ' This appears only for the Set_x_Sources_x_To_x_Default_x_Value choice. The 0.0 default
        ' is then the value substituted.
        AddDouble("HiHi_DefaultValue", "Default Value", "The value to use when the Source When Bad is set to Set Sources to Default Value.  See Source When Bad for full description.", 0.0, "Visible,HiHi_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Default_x_Value")
        ' This appears only for the Set_x_Sources_x_To_x_Tag_x_Value choice. The two substitute
        ' fields are never both shown.
        AddStr("HiHi_TagForSourceOnBadQuality", "Tag When Bad", "When Source When Bad is set to Set Sources To Tag Value this is the tag parameter to use for the value to set the source when the data quality is bad.", ePropInputType.Tag, "Visible,HiHi_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Tag_x_Value")
        '
        ' Time on and Counts parameters
        '
        AddBool("HiHi_TimeOnAndCountEnable", "Enable Time On and Counts", "When enabled it will keep track of how long the alarm is active and how many times it transitions from inactive to active state." + vbCrLf + "The Time On And Counts feature will keep track of the following" + vbCrLf + "How Long the alarm is active for the current instance." + vbCrLf + "How Long the alarm is active for the current day." + vbCrLf + "How Long the alarm is active for Period 1." + vbCrLf + "How Long the alarm is active for Period 2." + vbCrLf + "How Long the alarm is active for all of time." + vbCrLf + "How many times the alarm state has transitioned from inactive to active for the current day." + vbCrLf + "How many times the alarm state has transitioned from inactive to active for Period 1." + vbCrLf + "How many times the alarm state has transitioned from inactive to active for Period 2." + vbCrLf + "How many times the alarm state has transitioned from inactive to active For all of time.", False)
        ' The hour and minute fields on this and the next line default to 0, so the daily reset is
        ' at 00:00. The second field carries the help text for both.
        AddInt("HiHi_TimeOnAndCountCurrentDayResetHour", "Daily Reset -->", "", 0, ePropInputType.Universal, "Visible,HiHi_TimeOnAndCountEnable.IsChecked")
        AddInt("HiHi_TimeOnAndCountCurrentDayResetMinute", ":", "The time of day that the Time On and Counts is reset for the time and counts for the Current Day.", 0, ePropInputType.Universal, "Visible,HiHi_TimeOnAndCountEnable.IsChecked")
        ' The units are preset to Hours and apply to the time values only, not to the counts.
        AddEnum(Of TimeOnTypes)("HiHi_TimeOnUnits", "Time On Units", "The Time On values can be returned as Hours, Minutes, or Seconds", TimeOnTypes.Hours, "Visible,HiHi_TimeOnAndCountEnable.IsChecked")
        ' Both periods on this and the next line default to 0 minutes.
        AddDouble("HiHi_TimeOnAndCountPeriod1Minutes", "Period 1 -->", "The total time in minutes to track for Period 1 of Time On and Counts.", 0, "Visible,HiHi_TimeOnAndCountEnable.IsChecked", "Minutes")
        AddDouble("HiHi_TimeOnAndCountPeriod2Minutes", "Period 2", "The total time in minutes to track for Period 2 of Time On and Counts.", 0, "Visible,HiHi_TimeOnAndCountEnable.IsChecked", "Minutes")
        AddBool("HiHi_ResetTimeOnAndCount", "Reset Time On and Counts Tag -->", "When enabled the Time On and Counts totals are reset when the Boolean Tag defined transitions from False to True.", False, "Visible,HiHi_TimeOnAndCountEnable.IsChecked")
        AddStr("HiHi_ResetTimeOnAndCountTag", "", "The Boolean Tag that will reset the Time On and Counts totals when its value transitions from False to True.", ePropInputType.Tag, "Visible,HiHi_TimeOnAndCountEnable.IsChecked & HiHi_ResetTimeOnAndCount.IsChecked")

        EndTab("High High")
    End Sub
End Class
