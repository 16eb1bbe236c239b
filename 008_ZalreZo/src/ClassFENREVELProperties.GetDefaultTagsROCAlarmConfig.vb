' Builds the property sheet for a tag's Rate of Change alarm limit. A tab is opened, a long run of
' Add* calls registers each setting with a label, help text, default value and a visibility
' binding, and the tab is closed. Nearly every binding tests ROC_ParameterSource, so selecting a
' data source decides which block of settings is shown. Settings for Universal Driver Interface
' drivers are read from the shared OASUDI.m_UDIDriverSDK lists under a lock, given the ROC_
' prefix, and have their own bindings rewritten so they refer to the ROC_ copies. Order matters
' only in that all properties must be added between BeginTab and EndTab.
Imports System.IO
Imports EvviRen
Imports BrateRa

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Registers every ROC_ property in one pass; the sequence of calls is the order in which they
    ''' are added to the tab. Bindings use the form "Visible,&lt;expr&gt;", where expr combines
    ''' PropertyName.Member or PropertyName.IsChecked terms with ! for not, &amp; for and, | for or,
    ''' and parentheses. Enum members are named as declared, for example AB_x_Logix.
    ''' </summary>
    Private Sub GetDefaultTagsROCAlarmConfig(ByVal versionNumber As Integer)

        ' Opens the ROC tab. EndTab("ROC") at the end of the method closes it, so any new ROC
        ' property must be added between these two calls.
        BeginTab("TabROC", "ROC", "appbar.Alarm.png", "")

        ' The fixed enable checkbox is hidden while Enable with Tag is checked. The two are
        ' alternatives, and only one of them is shown at a time.
        AddBool("ROC_AlarmEnable", "Enable Alarm -->", "Each Tag has a ROC Limit Parameter which acts as the Tag's Rate of Change Alarm Limit for evaluating alarm conditions from the Value Parameter.  If the value of the Value Parameter exceeds the ROC Limit the Tag is considered to be in a ROC alarm condition.  A license of .NET Alarm or Web Alarm is required for this the alarm limit to execute.", False, "Visible,!ROC_AlarmEnableWithTag.IsChecked")
        ' Has an empty binding, so it is always visible. Its checked state controls the visibility
        ' of the fixed enable box above and of the tag and Enable On False settings below.
        AddBool("ROC_AlarmEnableWithTag", "Enable with Tag -->", "When enabled a Boolean Tag defined controls if the alarm limit is enabled.", False, "")
        ' Holds the Boolean tag path used when Enable with Tag is checked. The label is empty
        ' because the field sits after the Enable with Tag checkbox.
        AddStr("ROC_AlarmEnableTag", "", "Tag that will control when the alarm limit is enabled.", 1, "Visible,ROC_AlarmEnableWithTag.IsChecked")
        ' Inverts the sense of the enabling tag. It is only meaningful, and only shown, while
        ' Enable with Tag is checked.
        AddBool("ROC_AlarmEnableWithTagOnFalse", "Enable On False", "Alarm will be enabled when tag value is false instead of true.", False, "Visible,ROC_AlarmEnableWithTag.IsChecked")
        ' Latching has no binding and is offered for every data source.
        AddBool("ROC_LatchEnable", "Enable Latch", "When Latch Enable is set to true each alarm instance will latch in the active state and will only return to normal when ROCAlarmLatchReset is set to true after the alarm has returned to normal.", False, "")
        ' The selector that most bindings in this method test. Its default is the string "Value",
        ' and no member list is passed here. The help lists built-in sources and notes that driver
        ' interfaces also appear. The UDI loop below compares ROC_ParameterSource with each driver
        ' name, so those names act as members of this enum.
        AddEnum("ROC_ParameterSource", "Alarm Limit Source -->", "The source of where the value for the limit will come from. The Data Source can be set to one of the following types:" & vbCrLf & "Value: Fixed value that can be set in configuration or from any client." & vbCrLf & "AB Classic: Communications to Allen Bradley MicroLogix, SLC 500, and PLC-5." & vbCrLf & "AB Logix: Communications to Allen Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800." & vbCrLf & "AB Smart: Communications to Allen Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800 with self-adapting optimization for invalid addresses." & vbCrLf & "AWS IoT Gateway: Amazon Web Services IoT Gateway." & vbCrLf & "Azure IoT: Azure IoT Data Hub." & vbCrLf & "Calculation: Math equation with multiple tag parameters as a data source. The result is read only and cannot be written to. View the following video to see how to define a Calculation." & vbCrLf & "CanBus: CanBus interface" & vbCrLf & "Database: Read and update database individual column of record in table field name and where statement to specify which record." & vbCrLf & "File: A Binary, Text, or XML file." & vbCrLf & "Kafka: Communications to Kafka clusters." & vbCrLf & "Modbus: Modbus master communications for Modbus TCP, Modbus RTU, and Modbus ASCII all supported on both Ethernet and Serial interfaces." & vbCrLf & "MQTT: Communications to MQTT brokers to send and receive data to MQTT devices and software." & vbCrLf & "OPC: Value from Classic DA 2.XX or 3.0 OPC Server." & vbCrLf & "OPC UA: OPC UA Server." & vbCrLf & "Siemens: Communications to Siemens S7-200, S7-300, S7-400, S7-1200, and S7-1500." & vbCrLf & "Simulation: Dynamic simulation of data." & vbCrLf & "SNMP: Poll and write network devices - switches, UPS and PDU cards, printers - over SNMP v1, v2c or v3." & vbCrLf & "Sparkplug B: Communications to Sparkplug B MQTT brokers to send and receive data to Sparkplug B devices and software." & vbCrLf & "Tag: Value is from another tag parameter from the same service or remote service. The result is read only and cannot be written to." & vbCrLf & "Time: Date and time from the CPU clock." & vbCrLf & "UDP Client Tag: Tag from a remote service with the UDP Broadcast feature enabled." & vbCrLf & "Universal Driver Interfaces will also appear here in the Data Source property", "Value", "")

        ' Always visible and defaults to "Uncertain". Per its help text, it reflects the limit's
        ' quality only when the tag is first selected.
        AddStr("ROC_DataQuality", "Quality", "The data quality Of the alarm limit value." & vbCrLf & "This status only updates when you first select the Tag." & vbCrLf & "To refresh click on another Tag then back to this one.", "Uncertain", 36, "")

        ' The directory is taken from FENREVELSystem.configFilesDir when the help text is
        ' built. The file name is the full tag path plus parameter name, with .bin, .txt or
        ' .xml depending on the type selected.
        AddEnum(Of DataSourcesFile)("ROC_ParameterSourceFile", "File Type", "Select the file type When the Data Source is set to File" & vbCrLf & "FileBinary: Reads value from binary file with the file name of the full tag path And parameter name And extension .bin located in the directory " & FENREVELSystem.configFilesDir & ". When value is written to Tag the file will be updated with New value." & vbCrLf & "FileText: Reads value from text file with the file name of the full tag path And parameter name And extension .txt located in the directory " & FENREVELSystem.configFilesDir & ". When value is written to Tag the file will be updated with New value." & vbCrLf & "FileXML: Reads value from xml file With the file name Of the full tag path And parameter name And extension .xml located In the directory " & FENREVELSystem.configFilesDir & ". When value is written To Tag the file will be updated With New value.", DataSourcesFile.Text, "Visible,ROC_ParameterSource.File")
        ' Shown only for the Time source. The short help is given in the AddEnum call, and the
        ' long per-member description is attached through Detail on the object that AddEnum
        ' returns.
        AddEnum(Of DataSourcesTime)("ROC_ParameterSourceTime", "Time Type", "The date/time value to read when the Data Source is Time. All Time values are read-only.", DataSourcesTime.Date_x_Time_x_String, "Visible,ROC_ParameterSource.Time").Detail( _
            "Select the Date And time type When the Data Source is set to Time" & vbCrLf & _
            "Year: The current year as an Integer. Value is read only." & vbCrLf & _
            "Month: The current month as an Integer. Value is read only." & vbCrLf & _
            "Day: The current day as an Integer. Value is read only." & vbCrLf & _
            "Hour: The current hour as an Integer. Value is read only." & vbCrLf & _
            "Minute: The current minute as an Integer. Value is read only." & vbCrLf & _
            "Second: The current second as an Integer. Value is read only." & vbCrLf & _
            "Seconds Today: The total number of seconds elapsed in the current day as an Integer. Value is read only." & vbCrLf & _
            "Weekday: The current weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday." & vbCrLf & _
            "Weekday Name: The current weekday as a String. Value is read only." & vbCrLf & _
            "Date Time String: The current date And time as a String. Value is read only." & vbCrLf & _
            "UTC Year: The current Universal Time Code year as an Integer. Value is read only." & vbCrLf & _
            "UTC Month: The current Universal Time Code month as an Integer. Value is read only." & vbCrLf & _
            "UTC Day: The current Universal Time Code day as an Integer. Value is read only." & vbCrLf & _
            "UTC Hour: The current Universal Time Code hour as an Integer. Value is read only." & vbCrLf & _
            "UTC Minute: The current Universal Time Code minute as an Integer. Value is read only." & vbCrLf & _
            "UTC Second: The current Universal Time Code second as an Integer. Value is read only." & vbCrLf & _
            "UTC Seconds Today: The total number of seconds elapsed in the current Universal Time Code day as an Integer. Value is read only." & vbCrLf & _
            "UTC Weekday: The current Universal Time Code weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday." & vbCrLf & _
            "UTC Weekday Name: The current Universal Time Code weekday as a String. Value is read only." & vbCrLf & _
            "UTC Date Time String: The current Universal Time Code Date And time As a String. Value is read only.")

        ' Shown only for the System source. The disk counters among its members drive the
        ' visibility of the Drive selector on the next property.
        AddEnum(Of DataSourcesSystem)("ROC_ParameterSourceSystem", "System Counter", "Select which system performance counter feeds this parameter when the Data Source is set to System. All System counters are read only; disk counters require a Drive selection.", DataSourcesSystem.CPU_x_Percent, "Visible,ROC_ParameterSource.System")

        ' Combines an and with a parenthesised or. The drive is shown only when the source is
        ' System and the counter is one of the four disk members. For example, System with
        ' CPU_x_Percent hides it, and System with Disk_x_Free_x_Percent shows it.
        AddEnum(Of ClassParameterSystemTag.SystemDriveTypes)("ROC_SystemDrive", "Drive", "Select the drive for the disk counter. Windows maps Drive C..Z to letters C:..Z:; Linux maps them in order to detected fixed mounts (see startup log).", ClassParameterSystemTag.SystemDriveTypes.DriveC, "Visible,ROC_ParameterSource.System & (ROC_ParameterSourceSystem.Disk_x_Free_x_Percent | ROC_ParameterSourceSystem.Disk_x_Free_x_Bytes | ROC_ParameterSourceSystem.Disk_x_Total_x_Bytes | ROC_ParameterSourceSystem.Disk_x_Used_x_Percent)")

        ' The same informational text is passed as both the label and the help, and it is shown
        ' only when Azure IoT is selected as the source.
        AddStr("ROC_AzureLabel", "Azure IoT can only be set as a destination." & vbCrLf & _
               "See: https://help.example/getting-started/getting-started-azure-iot-data-hub/", "", "Azure IoT can only be set as a destination." & vbCrLf & _
               "See: https://help.example/getting-started/getting-started-azure-iot-data-hub/", 36, "Visible,ROC_ParameterSource.Azure_x_IoT")

        '--------------------------------------------------------------------------------------------
        'UDI driver properties
        '--------------------------------------------------------------------------------------------
        AddEnum("ROC_DriverInterface", "Select Driver Interface", "Select the defined Driver Interface For the Data Source selected.", Nothing, "Visible,!ROC_ParameterSource.Value & !ROC_ParameterSource.Calculation & !ROC_ParameterSource.Simulation & !ROC_ParameterSource.File & !ROC_ParameterSource.OPC & !ROC_ParameterSource.Tag & !ROC_ParameterSource.Time & !ROC_ParameterSource.System & !ROC_ParameterSource.UDP_x_Client_x_Tag")

        ' Holds the lock on m_AllDriversConfig for the whole loop. Other code that locks the same
        ' object therefore cannot change the driver lists while they are read here.
        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
            ' Walks the UDI lists as parallel arrays: index i in each list describes the same
            ' driver property. The count is taken from AllTagUDIDriverNamesList, so every other
            ' list read below must have at least that many entries, or Item(i) throws.
            For i As Integer = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList.Count - 1

                ' The driver's own binding for the property. It is rewritten below so its terms
                ' refer to the ROC_-prefixed copies of the driver's properties. An empty string
                ' skips the rewrite and leaves visibility to the source test alone.
                Dim visableBinding As String = OASUDI.m_UDIDriverSDK.AllTagUDIPropertyBindingList.Item(i)
                If visableBinding <> "" Then
                    ' Only a leading "Visible," is stripped. A binding without it is processed
                    ' whole.
                    If visableBinding.StartsWith("Visible,") Then
                        ' "Visible," is 8 characters, so Remove(0, 8) leaves just the expression.
                        visableBinding = visableBinding.Remove(0, 8)
                    End If
                    ' Spaces are replaced with "_+_" before splitting. Any space therefore stays
                    ' attached to the term it sits in, rather than being dropped by the splits.
                    visableBinding = visableBinding.Replace(" ", "_+_")
                    ' The top-level split is on "|", so or binds looser than and in the rewrite.
                    ' Each piece is an and-group.
                    Dim PropertyVisableArray As String() = visableBinding.Split("|")
                    ' The rewritten expression starts with " & " because it is appended after the
                    ' ROC_ParameterSource.<driver> test. The driver's conditions therefore only
                    ' narrow visibility within that source.
                    visableBinding = " & "
                    Dim count = 0
                    For Each PropertyVisableString As String In PropertyVisableArray
                        ' A parenthesis opens around the or-list only when there are two or more
                        ' or-groups. A single group is appended bare.
                        If count = 0 AndAlso PropertyVisableArray.GetLength(0) > 1 Then visableBinding += "("
                        If count > 0 Then visableBinding += " | "
                        ' Each or-group is split again on "&" into its and-terms.
                        Dim PropertyVisableSubArray As String() = PropertyVisableString.Split("&")
                        Dim count2 = 0
                        For Each PropertyVisableSubString As String In PropertyVisableSubArray
                            ' An and-group of two or more terms is wrapped in its own parentheses,
                            ' nested inside the or-list.
                            If count2 = 0 AndAlso PropertyVisableSubArray.GetLength(0) > 1 Then visableBinding += "("
                            If count2 > 0 Then visableBinding += " & "
                            ' Every term is prefixed with "ROC_", the driver name and a double
                            ' underscore. Example: driver Foo with binding
                            ' "Visible,Mode.A|Mode.B&Flag.IsChecked" becomes " & (ROC_Foo__Mode.A
                            ' | (ROC_Foo__Mode.B & ROC_Foo__Flag.IsChecked))".
                            visableBinding += "ROC_" & OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList.Item(i) & "__" & PropertyVisableSubString
                            count2 += 1
                        Next
                        ' Closes the and-group parenthesis. The count2 > 1 test matches the
                        ' condition that opened it.
                        If count2 > 1 Then visableBinding += ")"
                        count += 1
                    Next
                    ' Closes the outer or-list parenthesis. The count > 1 test mirrors the opening
                    ' test, which keeps the parentheses balanced.
                    If count > 1 Then visableBinding += ")"
                End If
                ' Builds the property directly rather than through an Add* helper, passing name,
                ' description, help, type, default, input type, visibility and units from index i.
                ' The name gets only the "ROC_" prefix. The binding always begins with the source
                ' test for this driver, followed by any rewritten conditions.
                Dim UDIPropMatch As New ClassProperty("ROC_" & OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList.Item(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDescList.Item(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyHelpList.Item(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyTypeList.Item(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList.Item(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyInputTypeList.Item(i), "Visible,ROC_ParameterSource." & OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList.Item(i) & visableBinding, OASUDI.m_UDIDriverSDK.AllTagUDIPropertyUnitsList.Item(i))
                ' Appended straight to m_TagProps, so the UDI properties take their place in the
                ' sequence between the Azure label and the UDP client item.
                m_TagProps.Add(UDIPropMatch)
            Next
        End SyncLock

        ' Shown only when the source is UDP Client Tag; it names the remote tag to receive.
        AddStr("ROC_UDPClientItem", "Tag", "The Tag In the broadcasting service To receive the value When Using one way UDP Broadcast feature.", 1, "Visible,ROC_ParameterSource.UDP_x_Client_x_Tag")
        ' Shown only for Calculation. The help embeds OEMSettings.OEM_Help_Web_Page at the time
        ' this list is built.
        AddStr("ROC_Calculation", "Calculation", "Edit the logic equation When the Data Source is set to Calculation.  See " & OEMSettings.OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", 7, "Visible,ROC_ParameterSource.Calculation")
        ' Shown only for the Tag source. It names the local or remote tag parameter that supplies
        ' the value.
        AddStr("ROC_TagClientItem", "Tag", "Specify a local or remote Tag To receive the value from when the Data Source is set to Tag.", 1, "Visible,ROC_ParameterSource.Tag")


        ' Shown only for OPC; the access path, enable and device read settings for the same source
        ' follow further down.
        AddStr("ROC_OPCItem", "OPC Item", "Set the OPC Item from a classic OPC DA Server.", 8, "Visible,ROC_ParameterSource.OPC")

        ' The database settings all share the Database source test. Table, where and order-by each
        ' pair a fixed text field with a checkbox and a tag field.
        AddStr("ROC_TableName", "Table or View", "The Table Name or View to use when Data Source is set to Database.", "", "Visible,ROC_ParameterSource.Database")
        ' When checked, this reveals the tag field on the next property.
        AddBool("ROC_UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.", False, "Visible,ROC_ParameterSource.Database")
        ' Shown only when both the source is Database and the table-name checkbox is checked.
        AddStr("ROC_TagForTableName", "", "When enabled the table name can be dynamically set with a Tag Parameter value.", 1, "Visible,ROC_ParameterSource.Database & ROC_UseTagValueForTableName.IsChecked")
        ' The column read from, or written to, when the source is Database.
        AddStr("ROC_FieldName", "Field Name", "The column name to read the value from or write the value to.", "", "Visible,ROC_ParameterSource.Database")
        ' Defaults to Double. It describes the type of the database column, not the tag's type.
        AddEnum(Of DBFieldTypes)("ROC_FieldDataType", "Field Data Type", "The data type of the field.", DBFieldTypes.Double, "Visible,ROC_ParameterSource.Database")
        ' Per its help, a write updates every row that matches this condition.
        AddStr("ROC_WhereString", "Where String", "The filter condition to specify which row to read and update.  When writing values all row matching where statement will be updated.", "", "Visible,ROC_ParameterSource.Database")
        ' When checked, this reveals the where-string tag field on the next property.
        AddBool("ROC_UseTagValueForWhereString", "Set Where String with Tag -->", "When enabled the Where String can be dynamically set with a Tag Parameter value.", False, "Visible,ROC_ParameterSource.Database")
        ' Requires both Database as the source and the where checkbox to be checked.
        AddStr("ROC_TagForWhereString", "", "The Tag and parameter that will specify the Where String when Set Where String with Tag is enabled.", 1, "Visible,ROC_ParameterSource.Database & ROC_UseTagValueForWhereString.IsChecked")
        ' Per its help, reading uses the first row of this ordering.
        AddStr("ROC_OrderByString", "Order By String", "The condition order the records to use top 1 when reading.", "", "Visible,ROC_ParameterSource.Database")
        ' When checked, this reveals the order-by tag field on the next property.
        AddBool("ROC_UseTagValueForOrderByString", "Set Order By String with Tag -->", "When enabled the Order By String can be dynamically set with a Tag Parameter value.", False, "Visible,ROC_ParameterSource.Database")
        ' Requires both Database as the source and the order-by checkbox to be checked.
        AddStr("ROC_TagForOrderByString", "", "The Tag and parameter that will specify the Order By String when Set Order By String with Tag is enabled.", 1, "Visible,ROC_ParameterSource.Database & ROC_UseTagValueForOrderByString.IsChecked")


        '--------------------------------------------------------------------------------------------
        'Driver properties
        '--------------------------------------------------------------------------------------------

        'Modbus
        AddInt16("ROC_ModbusDeviceAddress", "Device Address", "Set the Modbus Device Address.", 1, 0, "Visible,ROC_ParameterSource.Modbus", "")
        ' The memory type decides which per-packet limit is shown further down.
        AddEnum(Of ModbusMemoryTypes)("ROC_ModbusMemoryType", "Memory Type -->", "Set the Modbus Memory Type", ModbusMemoryTypes.Holding_x_Register, "Visible,ROC_ParameterSource.Modbus")
        ' Per its help, the memory type adds the base address. With Holding Register and address
        ' 1, the help describes this as reaching 40,000, and Zero Based Addressing then subtracts
        ' 1 before sending.
        AddInt("ROC_ModbusAddress", "Address", "Modbus address of point.  Use Zero Based Addressing to offset the address by 1." & vbCrLf & "The Memory Type selected will automatically add the necessary base address.  For example to address 40,000 set the Memory Type to Holding Register and the Address as 1." & vbCrLf & "Extended Addressing is also supported", 1, 0, "Visible,ROC_ParameterSource.Modbus", "")
        ' Defaults to Int16. The boolean and string members control the bit-position and
        ' word-count fields that follow.
        AddEnum(Of ModbusDataTypes)("ROC_ModbusDataType", "Modbus Data Type", "How the raw Modbus register bytes are interpreted for this point - integer, floating point, boolean, or string.", ModbusDataTypes.Int16, "Visible,ROC_ParameterSource.Modbus")
        ' Shown only for the three "As Boolean" integer types. With a plain Int16 the bit position
        ' is hidden.
        AddInt("ROC_ModbusBitPosition", "Bit Position -->", "Bit position within Integer.", 0, 0, "Visible,ROC_ParameterSource.Modbus & (ROC_ModbusDataType.Int16_x_As_x_Boolean | ROC_ModbusDataType.Int32_x_As_x_Boolean | ROC_ModbusDataType.Int64_x_As_x_Boolean)", "")
        ' Shown only when the Modbus data type is StringType; the default is 2 words.
        AddInt("ROC_ModbusNumberOfWordsForString", "Number Of Words", "The length Of the Modbus String When the Modbus Data Type is set to String.", 2, 0, "Visible,ROC_ParameterSource.Modbus & ROC_ModbusDataType.StringType", "")
        ' Defaults to checked, so addresses are one-based in configuration unless the user clears
        ' it.
        AddBool("ROC_ModbusZeroBasedAddressing", "Zero Based Address -->", "When enabled subtracts 1 from address before communicating To device.", True, "Visible,ROC_ParameterSource.Modbus")
        ' Per its help, this reverses word order for 64-bit values. The word and byte swap options
        ' that follow are separate settings.
        AddBool("ROC_ModbusLittleEndian", "Little-Endian -->", "Reverse word order for 64 bit values.", False, "Visible,ROC_ParameterSource.Modbus")

        ' Has no dependency on the data type; it is shown for every Modbus point.
        AddBool("ROC_ModbusWordSwap", "Word Swap -->", "Swaps Modbus words.", False, "Visible,ROC_ParameterSource.Modbus")
        ' Shown for every Modbus point, independent of the word swap above.
        AddBool("ROC_ModbusByteSwap", "Byte Swap", "Swaps Modbus bytes.", False, "Visible,ROC_ParameterSource.Modbus")
        ' The word limit, default 125, is shown only for register memory types.
        AddInt("ROC_ModbusMaxWordsPerPacket", "Max Words per Packet", "The maximum number of words per packet.", 125, 0, "Visible,ROC_ParameterSource.Modbus & (ROC_ModbusMemoryType.Holding_x_Register | ROC_ModbusMemoryType.Input_x_Register)", "")
        ' The bit limit, default 2000, is shown only for coil and input status types. At most one
        ' of these two limits is visible at a time.
        AddInt("ROC_ModbusMaxBitsPerPacket", "Max Bits per Packet", "The maximum number of bits per packet.", 2000, 0, "Visible,ROC_ParameterSource.Modbus & (ROC_ModbusMemoryType.Coil_x_Status | ROC_ModbusMemoryType.Input_x_Status)", "")


        'AB
        AddStr("ROC_ABAddress", "Address", "The Allen Bradley variable address.", 59, "Visible,ROC_ParameterSource.AB_x_Logix | ROC_ParameterSource.AB_x_Smart | ROC_ParameterSource.AB_x_Classic")
        ' Shown for AB Logix and AB Smart but not AB Classic, although the address above covers
        ' all three.
        AddEnum(Of ABLogixDataTypes)("ROC_ABLogixDataType", "AB Data Type", "Set the Data Type For AB Logix.  Use AUTO If you are uncertain Of your data type.", ABLogixDataTypes.AUTO, "Visible,ROC_ParameterSource.AB_x_Logix | ROC_ParameterSource.AB_x_Smart")

        'Siemens
        AddStr("ROC_SiemensAddress", "Address", "The Siemens variable address.  See " & OEMSettings.OEM_Help_Web_Page & "Data Sources-Siemens-Siemens Address Syntax For address syntax.", "Visible,ROC_ParameterSource.Siemens")
        ' Its String member reveals the string-length field on the next property.
        AddEnum(Of SiemensDataTypes)("ROC_SiemensDataType", "Siemens Data Type -->", "Set the Data Type For Siemens.", SiemensDataTypes.Int16, "Visible,ROC_ParameterSource.Siemens")
        ' Defaults to 254 and is shown only when the Siemens data type is String.
        AddInt("ROC_SiemensStringLength", "String Length -->", "The length Of the Siemens String When the Siemens Data Type is set to String.", 254, 0, "Visible,ROC_ParameterSource.Siemens & ROC_SiemensDataType.String", "")

        ' Shared by Siemens and all three AB sources, so it is added once rather than once per
        ' driver.
        AddInt("ROC_ArrayLength", "Array Length", "The length Of the Array.", 1, 0, "Visible,ROC_ParameterSource.Siemens | ROC_ParameterSource.AB_x_Logix | ROC_ParameterSource.AB_x_Smart | ROC_ParameterSource.AB_x_Classic", "")

        'CANBus
        AddEnum(Of CANBusBlockTypes)("ROC_CANBusBlockType", "Block Type -->", "Set the Block Type For CANBus.", CANBusBlockTypes.Binary, "Visible,ROC_ParameterSource.CANBus")
        ' Shown only for the CANBus source; the block type above and the index below share the
        ' same test.
        AddInt("ROC_CANBusBlockNumber", "Block Number -->", "Set the CANBus Block Number.", 0, 0, "Visible,ROC_ParameterSource.CANBus", "")
        ' Defaults to 1, while the block number defaults to 0.
        AddInt("ROC_CANBusIndex", "Index", "Set the CANBus Index.", 1, 0, "Visible,ROC_ParameterSource.CANBus", "")

        'SNMP
        AddStr("ROC_SNMPOid", "OID", "Numeric object identifier to read, e.g. 1.3.6.1.2.1.1.3.0 (sysUpTime). Scalar objects end in .0; table cells end in the row index. MIB names are not supported.", "", 69, "Visible,ROC_ParameterSource.SNMP")
        ' Defaults to Auto, which per its help reuses the type the agent last returned for the
        ' OID.
        AddEnum(Of SNMPValueTypes)("ROC_SNMPWriteType", "Write Type", "SNMP type used when this parameter is written. Auto uses the type the agent last returned for the OID, which is right for almost every writable object.", SNMPValueTypes.Auto, "Visible,ROC_ParameterSource.SNMP")

        'Kafka
        AddStr("ROC_KafkaTopic", "Topic", "The Kafka topic that supplies this parameter's value when the Data Source is Kafka.", "", "Visible,ROC_ParameterSource.Kafka")

        'Sparkplug B
        AddStr("ROC_SpBClientGroupID", "Client Group ID", "Sparkplug B Client Group ID.", "", "Visible,ROC_ParameterSource.Sparkplug_x_B")
        ' The Sparkplug B identifiers are four separate strings, each shown only for that source.
        AddStr("ROC_SpBClientEdgeNodeID", "Client Edge Node ID", "Sparkplug B Client Edge Node ID.", "", "Visible,ROC_ParameterSource.Sparkplug_x_B")
        ' Shown only for the Sparkplug_x_B source, alongside the group and edge node fields.
        AddStr("ROC_SpBClientDeviceID", "Client Device ID", "Sparkplug B Client Device ID.", "", "Visible,ROC_ParameterSource.Sparkplug_x_B")
        ' Shown only for the Sparkplug_x_B source; the metric name completes the four identifiers.
        AddStr("ROC_SpBClientMetricName", "Client Metric Name", "Sparkplug B Client Metric Name.", "", "Visible,ROC_ParameterSource.Sparkplug_x_B")

        'MQTT
        AddStr("ROC_MQTTTopic", "Topic", "The MQTT topic this parameter subscribes to for its value when the Data Source is MQTT.", "", "Visible,ROC_ParameterSource.MQTT")
        ' Defaults to AtMostOnce.
        AddEnum(Of QosTypes)("ROC_MQTTQoS", "Quality Of Service", "MQTT Quality Of Service.", QosTypes.AtMostOnce, "Visible,ROC_ParameterSource.MQTT")
        ' The topic timeout is shared by MQTT and Sparkplug B, while the other MQTT options are
        ' for MQTT alone. It defaults to 0 seconds.
        AddInt("ROC_MQTTTopicTimeout", "Topic Timeout", "MQTT Topic Timeout.", 0, 0, "Visible,ROC_ParameterSource.MQTT | ROC_ParameterSource.Sparkplug_x_B", "Seconds")
        ' Shown only for MQTT. The AWS block has a separate timestamp flag of its own.
        AddBool("ROC_MQTTIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the MQTT data.", False, "Visible,ROC_ParameterSource.MQTT")
        ' Shown only for MQTT. The AWS block has a separate quality flag of its own.
        AddBool("ROC_MQTTIncludeQuality", "Include Quality", "Include the quality In the MQTT data.", False, "Visible,ROC_ParameterSource.MQTT")

        'AWS IoT Gateway
        AddStr("ROC_AWSIoTGatewayTopic", "Topic", "AWS IoT Gateway Topic.", "", "Visible,ROC_ParameterSource.AWS_x_IoT_x_Gateway")
        ' AWS has its own timeout, separate from the one used by MQTT and Sparkplug B.
        AddInt("ROC_AWSIoTGatewayTopicTimeout", "Topic Timeout", "AWS IoT Gateway Topic Timeout.", 0, 0, "Visible,ROC_ParameterSource.AWS_x_IoT_x_Gateway", "Seconds")
        ' Shown only for the AWS_x_IoT_x_Gateway source.
        AddBool("ROC_AWSIoTGatewayIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the AWS IoT Gateway data.", False, "Visible,ROC_ParameterSource.AWS_x_IoT_x_Gateway")
        ' Shown only for the AWS_x_IoT_x_Gateway source.
        AddBool("ROC_AWSIoTGatewayIncludeQuality", "Include Quality", "Include the quality In the AWS IoT Gateway data.", False, "Visible,ROC_ParameterSource.AWS_x_IoT_x_Gateway")

        'OPC Classic
        AddStr("ROC_OPCAccessPath", "Access Path", "Set the OPC Access Path from a classic OPC DA Server.  Most OPC Servers Do Not require an Access Path.  It is very rare that the OPC Server needs this Property.", "", "Visible,ROC_ParameterSource.OPC")
        ' When checked, this reveals the enabling-tag field on the next property.
        AddBool("ROC_OPCEnableComm", "Enable by Tag -->", "Enable Or Disable OPC Classic communications based On a Tag.  When the value Of the Tag defined is True the communications To the OPC Item is enabled, When False it is disabled.", False, "Visible,ROC_ParameterSource.OPC")
        ' Requires OPC as the source and Enable by Tag to be checked.
        AddStr("ROC_OPCEnableCommTag", "", "The Tag that will enable Or disable communications To the OPC Item When the Enable by Tag Property is enabled.", 1, "Visible,ROC_ParameterSource.OPC & ROC_OPCEnableComm.IsChecked")
        ' Device Read and the update rate are exclusive: checking this hides the OPC update rate.
        AddBool("ROC_EnableDeviceRead", "Device Read -->", "When enabled the Tag defined For the Device Read will control communications To only read the OPC Item With a SyncRead When the tag transitions from False To True.  Normal asynchronous communications is disabled If this Property is enabled.", False, "Visible,ROC_ParameterSource.OPC")
        ' Shown only while Device Read is checked; the tag's False-to-True transition triggers the
        ' read.
        AddStr("ROC_DeviceReadTag", "", "The Tag that will cause a syncread To the OPC Item When the value transitions from False To True.", 1, "Visible,ROC_ParameterSource.OPC & ROC_EnableDeviceRead.IsChecked")
        ' Hidden when Device Read is checked. Per its help, each distinct rate creates its own
        ' server group, so differing values multiply the number of groups.
        AddDouble("ROC_OPCUpdateRate", "OPC Update Rate -->", "OPC Update Rate.  Each unique rate creates an individual Group In the Server for subscription.", 1, "Visible,ROC_ParameterSource.OPC & !ROC_EnableDeviceRead.IsChecked", "Seconds")

        'OPC UA
        AddEnum(Of OPCUAIDTypes)("ROC_OPCUAIdType", "IdType", "OPC UA Id Type.", OPCUAIDTypes.String, "Visible,ROC_ParameterSource.OPC_x_UA")
        ' Shown only for the OPC_x_UA source, together with the IdType above and the namespace
        ' below.
        AddStr("ROC_OPCUANodeID", "NodeId", "OPC UA NodeId.", 9, "Visible,ROC_ParameterSource.OPC_x_UA")
        ' Shown only for OPC UA and defaults to an empty namespace.
        AddStr("ROC_OPCUANamespace", "Namespace", "OPC UA Namespace.", "", "Visible,ROC_ParameterSource.OPC_x_UA")
        ' Off by default.
        AddBool("ROC_OPCUARegisterNodeID", "Register NodeId", "Registers the NodeId with the server for optimized reading and writing with reduced packet size in OPC UA communications.", False, "Visible,ROC_ParameterSource.OPC_x_UA")
        ' Uses the UInt32 helper, so the queue size cannot be negative. It defaults to 1.
        AddUInt32("ROC_OPCUAQueueSize", "Queue Size", "Queue Size for OPC UA Node.", 1, "Visible,ROC_ParameterSource.OPC_x_UA")
        ' On by default.
        AddBool("ROC_OPCUADiscardOldest", "Discard Oldest", "Discard Oldest for OPC UA Node.", True, "Visible,ROC_ParameterSource.OPC_x_UA")
        ' Defaults to -1 seconds, a value that is not used for any other interval in this method.
        AddDouble("ROC_OPCUASamplingInterval", "Sampling Interval", "Sampling Interval for OPC UA Node.", -1, "Visible,ROC_ParameterSource.OPC_x_UA", "Seconds")
        ' Defaults to StatusValue.
        AddEnum(Of OPCUADataChangeTriggerTypes)("ROC_OPCUADataChangeTrigger", "Data Change Trigger", "Data Change Trigger type for OPC UA Node.", OPCUADataChangeTriggerTypes.StatusValue, "Visible,ROC_ParameterSource.OPC_x_UA")
        ' Choosing None hides the deadband amount on the next property.
        AddEnum(Of OPCUADeadbandTypes)("ROC_OPCUADeadbandType", "Deadband Type", "Deadband Type for OPC UA Node.", OPCUADeadbandTypes.None, "Visible,ROC_ParameterSource.OPC_x_UA")
        ' Shown only for OPC UA with a deadband type other than None.
        AddDouble("ROC_OPCUADeadband", "Deadband", "Deadband for OPC UA Node.", 0, "Visible,ROC_ParameterSource.OPC_x_UA & !ROC_OPCUADeadbandType.None", "")

        '--------------------------------------------------------------------------------------------
        'UDI driver properties
        '--------------------------------------------------------------------------------------------
        AddDouble("ROC_DriverInterfacePollingRate", "Polling Rate -->", "Polling rate for Driver Interface item.", 1, "Visible,!ROC_ParameterSource.Value & !ROC_ParameterSource.Calculation & !ROC_ParameterSource.Simulation & !ROC_ParameterSource.File & !ROC_ParameterSource.OPC & !ROC_ParameterSource.OPC_x_UA & !ROC_ParameterSource.Tag & !ROC_ParameterSource.Time & !ROC_ParameterSource.System & !ROC_ParameterSource.UDP_x_Client_x_Tag & !ROC_ParameterSource.CANBus & !ROC_ParameterSource.MQTT & !ROC_ParameterSource.Sparkplug_x_B & !ROC_ParameterSource.Kafka & !ROC_ParameterSource.Azure_x_IoT & !ROC_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")

        ' Although named DriverInterface, this is bound to the OPC UA source and hidden by the
        ' DriverInterface Device Read checkbox.
        AddDouble("ROC_DriverInterfacePublishingInterval", "Publishing Interval -->", "Publishing interval for OPC UA item.", 1, "Visible,ROC_ParameterSource.OPC_x_UA & !ROC_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")

        ' The exclusion lists of the DriverInterface properties differ. This one and its tag field
        ' do not exclude OPC UA, MQTT, Sparkplug B or Kafka, while the device-read pair excludes
        ' MQTT, Sparkplug B and Kafka. Review each list when adding a source.
        AddBool("ROC_DriverInterfaceEnableComm", "Enable by Tag -->", "Enable or Disable communications based on a Tag.  When the value of the Tag defined is true the communications to the Item is enabled, when false it is disabled.", False, "Visible,!ROC_ParameterSource.Value & !ROC_ParameterSource.Calculation & !ROC_ParameterSource.Simulation & !ROC_ParameterSource.File & !ROC_ParameterSource.OPC & !ROC_ParameterSource.Tag & !ROC_ParameterSource.Time & !ROC_ParameterSource.System & !ROC_ParameterSource.UDP_x_Client_x_Tag & !ROC_ParameterSource.CANBus & !ROC_ParameterSource.Azure_x_IoT")
        ' The same exclusions as the checkbox above, plus the requirement that Enable by Tag is
        ' checked.
        AddStr("ROC_DriverInterfaceEnableCommTag", "", "The Tag that will enable or disable communications to the OPC Item when the Enable by Tag property is enabled.", 1, "Visible,!ROC_ParameterSource.Value & !ROC_ParameterSource.Calculation & !ROC_ParameterSource.Simulation & !ROC_ParameterSource.File & !ROC_ParameterSource.OPC & !ROC_ParameterSource.Tag & !ROC_ParameterSource.Time & !ROC_ParameterSource.System & !ROC_ParameterSource.UDP_x_Client_x_Tag & !ROC_ParameterSource.CANBus & !ROC_ParameterSource.Azure_x_IoT & ROC_DriverInterfaceEnableComm.IsChecked")
        ' Its checked state also hides the polling rate and the OPC UA publishing interval defined
        ' above.
        AddBool("ROC_DriverInterfaceEnableDeviceRead", "Device Read -->", "When enabled the Tag defined for the Device Read will control communications to only read the item with when the tag transitions from false to true.  Normal polling communications is disabled if this property is enabled.", False, "Visible,!ROC_ParameterSource.Value & !ROC_ParameterSource.Calculation & !ROC_ParameterSource.Simulation & !ROC_ParameterSource.File & !ROC_ParameterSource.OPC & !ROC_ParameterSource.Tag & !ROC_ParameterSource.Time & !ROC_ParameterSource.System & !ROC_ParameterSource.UDP_x_Client_x_Tag & !ROC_ParameterSource.CANBus & !ROC_ParameterSource.Azure_x_IoT & !ROC_ParameterSource.MQTT & !ROC_ParameterSource.Sparkplug_x_B & !ROC_ParameterSource.Kafka")
        ' The same exclusions as the Device Read checkbox, plus the requirement that it is
        ' checked.
        AddStr("ROC_DriverInterfaceDeviceReadTag", "", "The Tag that will cause a read for the item when the value transitions from false to true if Device Read is enabled.", 1, "Visible,!ROC_ParameterSource.Value & !ROC_ParameterSource.Calculation & !ROC_ParameterSource.Simulation & !ROC_ParameterSource.File & !ROC_ParameterSource.OPC & !ROC_ParameterSource.Tag & !ROC_ParameterSource.Time & !ROC_ParameterSource.System & !ROC_ParameterSource.UDP_x_Client_x_Tag & !ROC_ParameterSource.CANBus & !ROC_ParameterSource.Azure_x_IoT & !ROC_ParameterSource.MQTT & !ROC_ParameterSource.Sparkplug_x_B & !ROC_ParameterSource.Kafka & ROC_DriverInterfaceEnableDeviceRead.IsChecked")

        '--------------------------------------------------------------------------------------------

        AddEnum(Of SimulationTypes)("ROC_SimulationType", "Simulation Type", "Ramp will increment in value from 0 to 99." & vbCrLf & "Sine will change value from -1 to 1 based on the time each 60 seconds." & vbCrLf & "Random will result in a random number with a range of 0 to 99" & vbCrLf & "Toggle will transition between true and false", SimulationTypes.Ramp, "Visible,ROC_ParameterSource.Simulation")

        ' Shown only for the Simulation source; the simulation type above has the same test.
        AddDouble("ROC_SimulationRate", "Simulation Rate", "The rate of value changing for Simulation data.", 1, "Visible,ROC_ParameterSource.Simulation", "Seconds")

        ' Hidden for the Value and File sources. Example: raw 10 with Gain 2 and Offset 5 reads as
        ' 10*2+5 = 25, and writing 25 sends (25-5)/2 = 10 to the source.
        AddDouble("ROC_Gain", "Gain -->", "The Gain is a multiplier to the raw incoming value except when the Data Source is Value:" & vbCrLf & _
                  "Value = Raw Value * Gain + Offset" & vbCrLf & _
                  "When writing to an item the calculation is reversed:" & vbCrLf & _
                  "Output Value = (Value - Offset) / Gain", 1, "Visible,!ROC_ParameterSource.Value & !ROC_ParameterSource.File", "")
        ' Shares its visibility with Gain, and both appear in the same forward and reverse
        ' formulas.
        AddDouble("ROC_Offset", "Offset", "The Offset is an addition to the raw incoming value except when the Data Source is Value:" & vbCrLf & _
                  "Value = Raw Value * Gain + Offset" & vbCrLf & _
                  "When writing to an item the calculation is reversed:" & vbCrLf & _
                  "Output Value = (Value - Offset) / Gain", 0, "Visible,!ROC_ParameterSource.Value & !ROC_ParameterSource.File", "")

        ' Alarm Properties
        AddDouble("ROC_Value", "Units / Hour -->", "The alarm limit for Rate of Change alarms that is specified in Units per Hour." & vbCrLf & _
                  "Use the Sample Rate to determine how frequently to compare the rate of change.", 100, "Visible,ROC_ParameterSource.Value", "")
        ' Has an empty binding, so the deadband is offered whatever the limit source.
        AddDouble("ROC_AlarmDeadband", "Deadband", "The amount that the value must be within the limit before the alarm condition is cleared", 0, "", "")

        ' Hidden for sources that are always read-only, such as Calculation, Tag, Time, System,
        ' Simulation, UDP Client Tag and Sparkplug B.
        AddBool("ROC_ReadOnlyValue", "Read Only", "When enabled the value of the parameter cannot be written to.", False, "Visible,!ROC_ParameterSource.Calculation & !ROC_ParameterSource.Tag & !ROC_ParameterSource.Time & !ROC_ParameterSource.System & !ROC_ParameterSource.Simulation & !ROC_ParameterSource.UDP_x_Client_x_Tag & !ROC_ParameterSource.Sparkplug_x_B")

        ' Shown as Sample Rate but stored under ROC_AlarmDelayTime. It defaults to 3600 seconds,
        ' the same span as the per-hour units of ROC_Value.
        AddInt("ROC_AlarmDelayTime", "Sample Rate", "The sampling rate in seconds on how frequently the rate of change alarm is evaluated.", 3600, 0, "", "Seconds")

        ' Defaults to alarming on both positive and negative rates of change.
        AddEnum(Of ROCAlarmTypes)("ROC_ROCAlarmType", "Alarm Type", "Alarm can be enabled to alarm on both positive and negative rate of change, positive rate of change only, or negative rate of change only.", ROCAlarmTypes.Negative_x_And_x_Positive, "")

        ' Checking this reveals the start and end date fields.
        AddBool("ROC_DateRangeDisable", "Date Disable -->", "Disable the alarm between a Start date and End date.", False, "")
        ' The start date has no help text of its own; the end date's help covers the pair.
        AddDate("ROC_DateRangeDisableStart", "Start: -->", "", "Visible,ROC_DateRangeDisable.IsChecked")
        ' Shown only while Date Disable is checked, together with the start date.
        AddDate("ROC_DateRangeDisableEnd", "End:", "The alarm will be disabled between the 2 dates specified.", "Visible,ROC_DateRangeDisable.IsChecked")
        ' Checking this reveals the four hour and minute fields that follow.
        AddBool("ROC_DailyTimeRangeDisable", "Daily Disable -->", "Disable the alarm daily between the Start Hour and Minute and the End Hour and Minute.", False, "")
        ' The start hour defaults to 0 and has no help; the last field of the four carries the
        ' help for the range.
        AddInt("ROC_DailyTimeRangeDisableStartHour", "-->", "", 0, 0, "Visible,ROC_DailyTimeRangeDisable.IsChecked", "")
        ' The start minute is shown only while Daily Disable is checked.
        AddInt("ROC_DailyTimeRangeDisableStartMinute", ": -->", "", 0, 0, "Visible,ROC_DailyTimeRangeDisable.IsChecked", "")
        ' The end hour defaults to 0, like the start fields.
        AddInt("ROC_DailyTimeRangeDisableEndHour", "to -->", "", 0, 0, "Visible,ROC_DailyTimeRangeDisable.IsChecked", "")
        ' Completes the daily range. All four fields default to 0.
        AddInt("ROC_DailyTimeRangeDisableEndMinute", ":", "The alarm will be disabled between the 2 times specified in hours and minutes.", 0, 0, "Visible,ROC_DailyTimeRangeDisable.IsChecked", "")

        ' The base alarm text, with no binding. The dynamic text type below can prepend, append or
        ' replace it.
        AddStr("ROC_Desc", "Alarm Text", "Alarm text to use for Alarm Logging, Alarm Notfication, and .NET and Web Alarm interface." & vbCrLf & "The Alarm Text can be fixed or dynamic with the Dynamic Alarm Text attribute.", "")
        ' Defaults to Static_x_Alarm_x_Text, which shows neither the text tag nor the calculation
        ' field.
        AddEnum(Of DynamicAlarmTextTypes)("ROC_SetAlarmTextType", "Alarm Text Type", "The Alarm Text of an alarm message can be dynamic based on other Tag values." & vbCrLf & _
                                          "The following options can be used for changing the Alarm Text" & vbCrLf & _
                                          "Static Alarm Text: No change to the alarm text is performed, the default Alarm Text is used." & vbCrLf & _
                                          "Prepend Alarm Text: Adds the value of the dynamic alarm text tag ahead of the base Alarm Text." & vbCrLf & _
                                          "Overwrite Alarm Text: Replaces the alarm text entirely with the value of the dynamic alarm text tag." & vbCrLf & _
                                          "Append Alarm Text: Appends the value of the dynamic alarm text after the base Alarm Text." & vbCrLf & _
                                          "Calculation: The alarm text is replaced with the result of a Calculation." & vbCrLf & _
                                          "When the alarm occurs the current value of the alarm message is locked for that instance of the alarm so when it is acknowledged or it clears the message is the same for all states.", DynamicAlarmTextTypes.Static_x_Alarm_x_Text, "")

        ' Shown for the three members listed in this binding; the calculation member has its own
        ' field on the next property.
        AddStr("ROC_SetAlarmTextTag", "Dynamic Text Tag", "Set the Tag that will contain the string value to update the alarm text.", 1, "Visible,ROC_SetAlarmTextType.Preset_x_Alarm_x_Text | ROC_SetAlarmTextType.Overwrite_x_Alarm_x_Text | ROC_SetAlarmTextType.Append_x_Alarm_x_Text")
        ' Shown only when the alarm text type is Calculation, and uses the same help page
        ' reference as the data source calculation.
        AddStr("ROC_SetAlarmTextCalculation", "Calculation", "Edit the logic equation When the Dyanmic Alarm Text is set to Calculation.  See " & OEMSettings.OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", 7, "Visible,ROC_SetAlarmTextType.Calculation")
        ' Passes Nothing for the choices, like ROC_DriverInterface; per its help, users may also
        ' type a new group.
        AddEnum("ROC_AlarmGroup", "Group -->", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. Simply enter the new alarm group or select from the existing list of groups.  OPC, System, and Tag Client are default alarm groups used to identify system and communication alarms.", Nothing, "")
        ' Defaults to 0. Per its help, the range is 0 to 2,147,483,647, the positive Int32 range.
        AddInt("ROC_AlarmPriority", "Priority", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. The valid range is from 0 to 2,147,483,647.", 0, 0, "", "")
        ' Always visible, and off by default.
        AddBool("ROC_LogAsEvent", "Log As Event", "When the Value reaches the alarm limit the event will not be indicated and recorded as an alarm with acknowledge state, but instead as an event that just records the one instance of when it reaches the alarm limit.", False, "")
        ' Measured in hours and defaults to 0, so timestamps are unshifted unless set.
        AddInt("ROC_TimeStampOffsetHours", "Time Stamp Offset", "The amount of time to offset the alarm timestamp to match a particular time zone.  If you prefer to use Universal Time Code enable the property Use UTC Timestamp under Configure-Options-OPC.", 0, 0, "", "Hours")
        ' A plain string with no binding.
        AddStr("ROC_Units", "Units", "Engineering Units of the alarm limit and value.", "")
        ' Always visible; it takes the document path included with an alarm message.
        AddStr("ROC_Document", "Document", "The document path that is included in an alarm message.", 3, "")

        ' The help text embeds OEMSettings.OEM_Short_Product_Name for both trend clients.
        AddBool("ROC_IsTrendPoint", "Trend Point", "Enable Trend Point to have the Parameter available for trending from " & OEMSettings.OEM_Short_Product_Name & " Trend .NET and " & OEMSettings.OEM_Short_Product_Name & " Web Trend.   You can data log a Parameter value without trending the point If desired.", False, "")
        ' The high range serves two uses: the default trend pen top and the upper limit for Limit
        ' Writes.
        AddDouble("ROC_HighRange", "High Range -->", "The Default Y Axis Range High For a trend pen and the high limit when Limit Writes is enabled.", 100, "", "")
        ' The low range also serves two uses: the default trend pen bottom and the lower limit for
        ' Limit Writes.
        AddDouble("ROC_LowRange", "Low Range", "The Default Y Axis Range Low For a trend pen and the low limit when Limit Writes is enabled.", 0, "", "")
        ' Relies on the High Range and Low Range above. The two defaults, 100 and 0, bound writes
        ' when this is checked.
        AddBool("ROC_LimitWrites", "Limit Writes within Range", "Limit writes from users and clients within the High Range and Low Range.", False, "")

        ' Hidden for Time, System and Simulation. Its members decide which of the default value
        ' and tag fields below is shown, and whether the OPC override applies.
        AddEnum(Of SourceWhenBadTypes)("ROC_SourceValuesOnBadQuality", "Source When Bad -->", "Allows the value and data quality to be overridden when the value quality is bad." & vbCrLf & "The following are the four (4) available options for Source When Bad:" & vbCrLf & "Normal Bad Quality: When the data source is bad quality the result is bad quality. With Calculations any one of the source tags in the calculation being bad quality will cause the result to be bad quality." & vbCrLf & "Set Sources To Default Value: When the data source quality is bad the source value is overridden to be what is set as Default Value with the data type of Default Value Type. With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set to the Default Value when its individual data quality is bad. This will result in the calculation performing the equation with the remaining actual values with tags with good quality and overriding the values for the tags that are bad quality." & vbCrLf & "Hold Sources To Last Good Value:  When the data sources quality changes to bad quality the last good value will be used as the data source.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be held with its last good value when its individual data quality is bad. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with each individual tags last good quality." & vbCrLf & "Set Sources To Tag Value: When the data sources quality is bad the value from another " & OEMSettings.OEM_Product_Name & " Tag will be used.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set from the other Tag value. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with the assigned tag's value.", SourceWhenBadTypes.Normal_x_Bad_x_Quality, "Visible,!ROC_ParameterSource.Time & !ROC_ParameterSource.System & !ROC_ParameterSource.Simulation")
        ' Shown only when the source is OPC and Source When Bad is not Normal Bad Quality. It
        ' defaults to checked, and Detail adds a longer description.
        AddBool("ROC_OverrideOPCQualityOnBadQuality", "Override OPC Quality When Bad", "Forces good OPC quality onto the OPC Systems.NET OPC Server output when Source When Bad is set to anything other than Normal Bad Quality and the Data Source is an OPC Item.", True, "Visible,ROC_ParameterSource.OPC & !ROC_SourceValuesOnBadQuality.Normal_x_Bad_x_Quality").Detail("Forces the OPC Quality that is passed onto the OPC Systems.NET OPC Server to good quality when the Data Source When Bad Quality is set to something other than the default of Normal Bad Quality and the Data Source is set to an OPC Item.")
        ' Shown only for the Set_x_Sources_x_To_x_Default_x_Value member.
        AddDouble("ROC_DefaultValue", "Default Value", "The value to use when the Source When Bad is set to Set Sources to Default Value.  See Source When Bad for full description.", 0, "Visible,ROC_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Default_x_Value", "")
        ' Shown only for the Set_x_Sources_x_To_x_Tag_x_Value member. At most one of this and the
        ' default value is visible.
        AddStr("ROC_TagForSourceOnBadQuality", "Tag When Bad", "When Source When Bad is set to Set Sources To Tag Value this is the tag parameter to use for the value to set the source when the data quality is bad.", 1, "Visible,ROC_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Tag_x_Value")

        ' Checking this reveals all of the Time On and Counts settings that follow.
        AddBool("ROC_TimeOnAndCountEnable", "Enable Time On and Counts", "When enabled it will keep track of how long the alarm is active and how many times it transitions from inactive to active state." & vbCrLf & "The Time On And Counts feature will keep track of the following" & vbCrLf & "How Long the alarm is active for the current instance." & vbCrLf & "How Long the alarm is active for the current day." & vbCrLf & "How Long the alarm is active for Period 1." & vbCrLf & "How Long the alarm is active for Period 2." & vbCrLf & "How Long the alarm is active for all of time." & vbCrLf & "How many times the alarm state has transitioned from inactive to active for the current day." & vbCrLf & "How many times the alarm state has transitioned from inactive to active for Period 1." & vbCrLf & "How many times the alarm state has transitioned from inactive to active for Period 2." & vbCrLf & "How many times the alarm state has transitioned from inactive to active For all of time.", False, "")

        ' The daily reset hour and minute default to 00:00.
        AddInt("ROC_TimeOnAndCountCurrentDayResetHour", "Daily Reset -->", "", 0, 0, "Visible,ROC_TimeOnAndCountEnable.IsChecked", "")
        ' The reset minute is shown only while Time On and Counts is enabled.
        AddInt("ROC_TimeOnAndCountCurrentDayResetMinute", ":", "The time of day that the Time On and Counts is reset for the time and counts for the Current Day", 0, 0, "Visible,ROC_TimeOnAndCountEnable.IsChecked", "")
        ' Defaults to Hours.
        AddEnum(Of TimeOnTypes)("ROC_TimeOnUnits", "Time On Units", "The Time On values can be returned as Hours, Minutes, or Seconds", TimeOnTypes.Hours, "Visible,ROC_TimeOnAndCountEnable.IsChecked")
        ' Measured in minutes and defaults to 0.
        AddDouble("ROC_TimeOnAndCountPeriod1Minutes", "Period 1 -->", "The total time in minutes to track for Period 1 of Time On and Counts.", 0, "Visible,ROC_TimeOnAndCountEnable.IsChecked", "Minutes")
        ' Has the same units and default as Period 1.
        AddDouble("ROC_TimeOnAndCountPeriod2Minutes", "Period 2", "The total time in minutes to track for Period 2 of Time On and Counts.", 0, "Visible,ROC_TimeOnAndCountEnable.IsChecked", "Minutes")
        ' Shown only while Time On and Counts is enabled, and itself reveals the reset tag field
        ' on the next property.
        AddBool("ROC_ResetTimeOnAndCount", "Reset Time On and Counts Tag -->", "When enabled the Time On and Counts totals are reset when the Boolean Tag defined transitions from False to True.", False, "Visible,ROC_TimeOnAndCountEnable.IsChecked")
        ' Requires both Time On and Counts and the reset checkbox to be checked.
        AddStr("ROC_ResetTimeOnAndCountTag", "", "The Boolean Tag that will reset the Time On and Counts totals when its value transitions from False to True.", 1, "Visible,ROC_TimeOnAndCountEnable.IsChecked & ROC_ResetTimeOnAndCount.IsChecked")

        ' Closes the tab opened by BeginTab at the top of the method. Properties added after this
        ' call are outside the ROC tab.
        EndTab("ROC")

    End Sub

End Class
