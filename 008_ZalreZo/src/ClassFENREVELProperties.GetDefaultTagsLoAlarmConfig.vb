Imports BrateRa
Imports ToolboxVB

Partial Public Class ClassOASProperties

    Private Sub GetDefaultTagsLoAlarmConfig(versionNumber As Int32)

        'add Parameters with properties 

        BeginTab("TabLo", "Low", "appbar.Alarm.png", "")
        'Add a tab group for the Low alarm //Be sure to use the associated "EndTab" call so that all the Tab properties are clumped together.

        AddBool("Lo_AlarmEnable", "Enable Alarm -->", "Each Tag has a Low Limit Parameter which acts as the Tag's Low Alarm Limit for evaluating alarm conditions from the Value Parameter.  If the value of the Value Parameter exceeds the Low Limit the Tag is considered to be in a Low alarm condition.  A license of .NET Alarm or Web Alarm is required for this the alarm limit to execute.", False, "Visible,!Lo_AlarmEnableWithTag.IsChecked")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_AlarmEnableWithTag", "Enable with Tag -->", "When enabled a Boolean Tag defined controls if the alarm limit is enabled.", False, "")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_AlarmEnableTag", "", "Tag that will control when the alarm limit is enabled.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_AlarmEnableWithTag.IsChecked")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_AlarmEnableWithTagOnFalse", "Enable On False", "Alarm will be enabled when tag value is false instead of true.", False, "Visible,Lo_AlarmEnableWithTag.IsChecked")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_LatchEnable", "Enable Latch", "When Latch Enable is set to true each alarm instance will latch in the active state and will only return to normal when LowAlarmLatchReset is set to true after the alarm has returned to normal.", False, "")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum("Lo_ParameterSource", "Alarm Limit Source -->", "The source of where the value for the limit will come from. The Data Source can be set to one of the following types:" & vbCrLf &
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
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_DataQuality", "Quality", "The data quality Of the alarm limit value." & vbCrLf &
                                            "This status only updates when you first select the Tag." & vbCrLf &
                                            "To refresh click on another Tag then back to this one.", "Uncertain", ClassProperty.ePropInputType.Read_Only, "")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of DataSourcesFile)("Lo_ParameterSourceFile", "File Type", $"Select the file type When the Data Source is set to File{vbCrLf}" &
              $"FileBinary: Reads value from binary file with the file name of the full tag path And parameter name And extension .bin located in the directory {FENREVELSystem.configFilesDir}. When value is written to Tag the file will be updated with New value.{vbCrLf}" &
              $"FileText: Reads value from text file with the file name of the full tag path And parameter name And extension .txt located in the directory {FENREVELSystem.configFilesDir}. When value is written to Tag the file will be updated with New value.{vbCrLf}" &
              $"FileXML: Reads value from xml file With the file name Of the full tag path And parameter name And extension .xml located In the directory {FENREVELSystem.configFilesDir}. When value is written To Tag the file will be updated With New value.", DataSourcesFile.Text, "Visible,Lo_ParameterSource.File")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of DataSourcesTime)("Lo_ParameterSourceTime", "Time Type", "The date/time value to read when the Data Source is Time. All Time values are read-only.", DataSourcesTime.Date_x_Time_x_String, "Visible,Lo_ParameterSource.Time").Detail($"Select the Date And time type When the Data Source is set to Time{vbCrLf}" &
          $"Year: The current year as an Integer. Value is read only.{vbCrLf}" &
          $"Month: The current month as an Integer. Value is read only.{vbCrLf}" &
          $"Day: The current day as an Integer. Value is read only.{vbCrLf}" &
          $"Hour: The current hour as an Integer. Value is read only.{vbCrLf}" &
          $"Minute: The current minute as an Integer. Value is read only.{vbCrLf}" &
          $"Second: The current second as an Integer. Value is read only.{vbCrLf}" &
          $"Seconds Today: The total number of seconds elapsed in the current day as an Integer. Value is read only.{vbCrLf}" &
          $"Weekday: The current weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday.{vbCrLf}" &
          $"Weekday Name: The current weekday as a String. Value is read only.{vbCrLf}" &
          $"Date Time String: The current date And time as a String. Value is read only.{vbCrLf}" &
          $"UTC Year: The current Universal Time Code year as an Integer. Value is read only.{vbCrLf}" &
          $"UTC Month: The current Universal Time Code month as an Integer. Value is read only.{vbCrLf}" &
          $"UTC Day: The current Universal Time Code day as an Integer. Value is read only.{vbCrLf}" &
          $"UTC Hour: The current Universal Time Code hour as an Integer. Value is read only.{vbCrLf}" &
          $"UTC Minute: The current Universal Time Code minute as an Integer. Value is read only.{vbCrLf}" &
          $"UTC Second: The current Universal Time Code second as an Integer. Value is read only.{vbCrLf}" &
          $"UTC Seconds Today: The total number of seconds elapsed in the current Universal Time Code day as an Integer. Value is read only.{vbCrLf}" &
          $"UTC Weekday: The current Universal Time Code weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday.{vbCrLf}" &
          $"UTC Weekday Name: The current Universal Time Code weekday as a String. Value is read only.{vbCrLf}" &
          $"UTC Date Time String: The current Universal Time Code Date And time As a String. Value is read only.")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of ClassFENREVELProperties.DataSourcesSystem)("Lo_ParameterSourceSystem", "System Counter",
            "Select which system performance counter feeds this parameter when the Data Source is set to System. All System counters are read only; disk counters require a Drive selection.",
            ClassFENREVELProperties.DataSourcesSystem.CPU_x_Percent, "Visible,Lo_ParameterSource.System")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of ClassParameterSystemTag.SystemDriveTypes)("Lo_SystemDrive",
            "Drive",
            "Select the drive for the disk counter. Windows maps Drive C..Z to letters C:..Z:; Linux maps them in order to detected fixed mounts (see startup log).",
            ClassParameterSystemTag.SystemDriveTypes.DriveC,
            "Visible,Lo_ParameterSource.System & (Lo_ParameterSourceSystem.Disk_x_Free_x_Percent | Lo_ParameterSourceSystem.Disk_x_Free_x_Bytes | Lo_ParameterSourceSystem.Disk_x_Total_x_Bytes | Lo_ParameterSourceSystem.Disk_x_Used_x_Percent)")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_AzureLabel", $"Azure IoT can only be set as a destination.{vbCrLf}" &
                                $"See: https://docs.example/getting-started/getting-started-azure-iot-data-hub/", "", $"Azure IoT can only be set as a destination.{vbCrLf}" &
                                                                                                                                    $"See: https://docs.example/getting-started/getting-started-azure-iot-data-hub/", ClassProperty.ePropInputType.Read_Only, "Visible,Lo_ParameterSource.Azure_x_IoT")

        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum("Lo_DriverInterface", "Select Driver Interface", "Select the defined Driver Interface For the Data Source selected.", Nothing, "Visible,!Lo_ParameterSource.Value & !Lo_ParameterSource.Calculation & !Lo_ParameterSource.Simulation & !Lo_ParameterSource.File & !Lo_ParameterSource.OPC & !Lo_ParameterSource.Tag & !Lo_ParameterSource.Time & !Lo_ParameterSource.System & !Lo_ParameterSource.UDP_x_Client_x_Tag")

        'add UDI Tags
        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig

            'process UDI Tags properties defined
            Dim i As Int32
            ' Index i walks several parallel lists from m_UDIDriverSDK in step: driver names,
            ' bindings, property names, descriptions, help, types, defaults, input types and
            ' units. Every one of them must have at least as many entries as
            ' AllTagUDIDriverNamesList and be in the same order, or a property gets another
            ' entry's attributes or the indexing throws. The lists are read while holding the
            ' lock on m_AllDriversConfig. This only excludes other code that locks that same
            ' object. If the list is empty, no driver properties are added and the loop body
            ' never runs.
            For i = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList.Count - 1
                ' propBind holds the driver's raw visibility condition for this property. It
                ' is rewritten below, so it must be read fresh for each index.
                Dim propBind As String = OASUDI.m_UDIDriverSDK.AllTagUDIPropertyBindingList(i)

                ' An empty binding leaves propBind as "". The property's visibility is then
                ' just "Visible,Lo_ParameterSource.<driver>", so it shows whenever that driver
                ' is the selected Alarm Limit Source.
                If propBind <> "" Then
                    ' The driver binding may carry its own "Visible," prefix. It is removed
                    ' because the full string passed to ClassProperty adds exactly one
                    ' "Visible," in front of the driver-source condition. Only a leading
                    ' occurrence is removed, and the comparison is case sensitive.
                    If propBind.StartsWith("Visible,") Then
                        ' The count of 8 is the length of "Visible,", so only that prefix is
                        ' dropped and the rest of the expression is kept unchanged.
                        propBind = propBind.Remove(0, 8)
                    End If
                    ' Every space becomes "_+_" before any splitting, so a space next to a |
                    ' or & ends up inside the neighbouring operand name. For example, "A | B"
                    ' yields the operands "A_+_" and "_+_B", not "A" and "B".
                    propBind = propBind.Replace(" ", "_+_")

                    'process list entries separated by |
                    Dim propBindListOrs() As String = propBind.Split("|")
                    ' The driver's binding has already been split into propBindListOrs, so the
                    ' variable is reused to build the output fragment. That fragment starts
                    ' with " & " because it is appended after
                    ' "Visible,Lo_ParameterSource.<driver>". The split on | happens first and
                    ' the split on & happens inside each part, so & groups tighter than |.
                    ' Worked example: driver "Drv" with binding "Visible,A|B&C" produces " &
                    ' (Lo_Drv__A | (Lo_Drv__B & Lo_Drv__C))". The final string is
                    ' "Visible,Lo_ParameterSource.Drv & (Lo_Drv__A | (Lo_Drv__B &
                    ' Lo_Drv__C))".
                    propBind = " & "
                    ' k0 counts the | terms emitted so far. It drives the leading bracket, the
                    ' " | " separators and the final closing bracket.
                    Dim k0 As Int32 = 0
                    For Each orList As String In propBindListOrs
                        ' An opening parenthesis is written only when there are two or more |
                        ' terms. The matching close at the end of the outer loop uses k0 > 1,
                        ' which holds exactly then, so the two tests must change together. A
                        ' single term such as "A" becomes " & Lo_Drv__A" with no brackets.
                        If k0 = 0 AndAlso propBindListOrs.GetLength(0) > 1 Then
                            propBind &= "("
                        End If
                        ' The " | " separator goes before every term except the first, so the
                        ' expression never starts or ends with an operator.
                        If k0 > 0 Then
                            propBind &= " | "
                        End If

                        'process list entries separated by & and create binding visible if strings
                        Dim propBindListAnds() As String = orList.Split("&")
                        ' Each operand is written with the prefix "Lo_<driver name>__", so the
                        ' driver's binding names the driver's own properties without any
                        ' prefix. Any "!" or other text in an operand stays after that prefix.
                        Dim andProp As String
                        ' This counter restarts for each | term. It decides both the opening
                        ' bracket and the " & " separators for that term only.
                        Dim k1 As Int32 = 0
                        ' Operands are appended in the order they appear in the driver's
                        ' binding text.
                        For Each andProp In propBindListAnds
                            ' Each & group is wrapped in parentheses only when it has two or
                            ' more operands. This keeps it grouped against the surrounding |
                            ' operators, as in "(Lo_Drv__B & Lo_Drv__C)". The close below
                            ' tests k1 > 1, which equals this condition because k1 ends at the
                            ' array length.
                            If k1 = 0 AndAlso propBindListAnds.GetLength(0) > 1 Then
                                propBind &= "("
                            End If
                            ' The " & " separator goes before every operand except the first
                            ' within one | term.
                            If k1 > 0 Then
                                propBind &= " & "
                            End If

                            'create visible binding statement
                            propBind &= "Lo_" & OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(i) & "__" & andProp

                            ' The counter is incremented after the operand is appended, so the
                            ' first operand never gets a leading " & ".
                            k1 += 1
                        Next
                        ' This closes the bracket opened for this | term only if one was
                        ' opened. After the inner loop, k1 holds the number of & operands.
                        If k1 > 1 Then
                            propBind &= ")"
                        End If
                        ' The counter is incremented after the term is written, so the next
                        ' term gets the " | " separator.
                        k0 += 1
                    Next
                    ' This closes the outer bracket opened when there were several | terms. k0
                    ' now equals the number of | terms.
                    If k0 > 1 Then
                        propBind &= ")"
                    End If
                End If

                'add property
                Dim newprop = New ClassProperty("Lo_" & OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDescList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyHelpList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyTypeList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyInputTypeList(i), "Visible,Lo_ParameterSource." & OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(i) & propBind, OASUDI.m_UDIDriverSDK.AllTagUDIPropertyUnitsList(i))
                ' Driver properties are added straight to m_TagProps rather than through the
                ' AddStr/AddBool helpers, because their type, input type and units come from
                ' the driver lists. Because this runs between Lo_DriverInterface and
                ' Lo_UDPClientItem, they sit at that position inside the Low tab. Each index
                ' adds one property named "Lo_" plus the listed property name. Nothing here
                ' checks whether that name is already present.
                m_TagProps.Add(newprop)

            Next
        End SyncLock

        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_UDPClientItem", "Tag", "The Tag In the broadcasting service To receive the value When Using one way UDP Broadcast feature.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_ParameterSource.UDP_x_Client_x_Tag")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_Calculation", "Calculation", "Edit the logic equation When the Data Source is set to Calculation.  See " & OEMSettings.OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", ClassProperty.ePropInputType.CalculationEditor, "Visible,Lo_ParameterSource.Calculation")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_TagClientItem", "Tag", "Specify a local or remote Tag To receive the value from when the Data Source is set to Tag.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_ParameterSource.Tag")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_OPCItem", "OPC Item", "Set the OPC Item from a classic OPC DA Server.", ClassProperty.ePropInputType.OPCWizard, "Visible,Lo_ParameterSource.OPC")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_TableName", "Table or View", "The Table Name or View to use when Data Source is set to Database.", "", "Visible,Lo_ParameterSource.Database")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.", False, "Visible,Lo_ParameterSource.Database")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_TagForTableName", "", "The Tag and parameter that will specify the name of the Table of View when Set Table Name with Tag is enabled.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_ParameterSource.Database & Lo_UseTagValueForTableName.IsChecked")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_FieldName", "Field Name", "The column name to read the value from or write the value to.", "", "Visible,Lo_ParameterSource.Database")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of DBFieldTypes)("Lo_FieldDataType", "Field Data Type", "The data type of the field.", DBFieldTypes.Double, "Visible,Lo_ParameterSource.Database")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_WhereString", "Where String", "The filter condition to specify which row to read and update.  When writing values all row matching where statement will be updated.", "", "Visible,Lo_ParameterSource.Database")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_UseTagValueForWhereString", "Set Where String with Tag -->", "When enabled the Where String can be dynamically set with a Tag Parameter value.", False, "Visible,Lo_ParameterSource.Database")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_TagForWhereString", "", "The Tag and parameter that will specify the Where String when Set Where String with Tag is enabled.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_ParameterSource.Database & Lo_UseTagValueForWhereString.IsChecked")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_OrderByString", "Order By String", "The condition order the records to use top 1 when reading.", "", "Visible,Lo_ParameterSource.Database")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_UseTagValueForOrderByString", "Set Order By String with Tag -->", "When enabled the Order By String can be dynamically set with a Tag Parameter value.", False, "Visible,Lo_ParameterSource.Database")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_TagForOrderByString", "", "The Tag and parameter that will specify the Order By String when Set Order By String with Tag is enabled.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_ParameterSource.Database & Lo_UseTagValueForOrderByString.IsChecked")
        'Create a property of 16 bit integer type  //Use the builder to set all attributes of the property

        AddInt16("Lo_ModbusDeviceAddress", "Device Address", "Set the Modbus Device Address.", 1, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.Modbus", "")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of ModbusMemoryTypes)("Lo_ModbusMemoryType", "Memory Type -->", "Set the Modbus Memory Type", ModbusMemoryTypes.Holding_x_Register, "Visible,Lo_ParameterSource.Modbus")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_ModbusAddress", "Address", $"Modbus address of point.  Use Zero Based Addressing to offset the address by 1.{vbCrLf}" &
                                              $"The Memory Type selected will automatically add the necessary base address.  For example to address 40,000 set the Memory Type to Holding Register and the Address as 1.{vbCrLf}" &
                                              $"Extended Addressing is also supported", 1, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.Modbus", "")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of ModbusDataTypes)("Lo_ModbusDataType", "Modbus Data Type", "How the raw Modbus register bytes are interpreted for this point - integer, floating point, boolean, or string.", ModbusDataTypes.Int16, "Visible,Lo_ParameterSource.Modbus")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_ModbusBitPosition", "Bit Position -->", "Bit position within Integer.", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.Modbus & (Lo_ModbusDataType.Int16_x_As_x_Boolean | Lo_ModbusDataType.Int32_x_As_x_Boolean | Lo_ModbusDataType.Int64_x_As_x_Boolean)", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_ModbusNumberOfWordsForString", "Number Of Words", "The length Of the Modbus String When the Modbus Data Type is set to String.", 2, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.Modbus & Lo_ModbusDataType.StringType", "")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_ModbusZeroBasedAddressing", "Zero Based Address -->", "When enabled subtracts 1 from address before communicating To device.", True, "Visible,Lo_ParameterSource.Modbus")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_ModbusLittleEndian", "Little-Endian -->", "Reverse word order for 64 bit values.", False, "Visible,Lo_ParameterSource.Modbus")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_ModbusWordSwap", "Word Swap -->", "Swaps Modbus words.", False, "Visible,Lo_ParameterSource.Modbus")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_ModbusByteSwap", "Byte Swap", "Swaps Modbus bytes.", False, "Visible,Lo_ParameterSource.Modbus")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_ModbusMaxWordsPerPacket", "Max Words per Packet", "The maximum number of words per packet.", 125, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.Modbus & (Lo_ModbusMemoryType.Holding_x_Register | Lo_ModbusMemoryType.Input_x_Register)", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_ModbusMaxBitsPerPacket", "Max Bits per Packet", "The maximum number of bits per packet.", 2000, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.Modbus & (Lo_ModbusMemoryType.Coil_x_Status | Lo_ModbusMemoryType.Input_x_Status)", "")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_ABAddress", "Address", "The Allen Bradley variable address.", ClassProperty.ePropInputType.AllenBradley, "Visible,Lo_ParameterSource.AB_x_Logix | Lo_ParameterSource.AB_x_Smart | Lo_ParameterSource.AB_x_Classic")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of ABLogixDataTypes)("Lo_ABLogixDataType", "AB Data Type", "Set the Data Type For AB Logix.  Use AUTO If you are uncertain Of your data type.", ABLogixDataTypes.AUTO, "Visible,Lo_ParameterSource.AB_x_Logix | Lo_ParameterSource.AB_x_Smart")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_SiemensAddress", "Address", "The Siemens variable address.  See " & OEMSettings.OEM_Help_Web_Page & "Data Sources-Siemens-Siemens Address Syntax For address syntax.", "Visible,Lo_ParameterSource.Siemens")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of SiemensDataTypes)("Lo_SiemensDataType", "Siemens Data Type -->", "Set the Data Type For Siemens.", SiemensDataTypes.Int16, "Visible,Lo_ParameterSource.Siemens")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_SiemensStringLength", "String Length -->", "The length Of the Siemens String When the Siemens Data Type is set to String.", 254, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.Siemens & Lo_SiemensDataType.String", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_ArrayLength", "Array Length", "The length Of the Array.", 1, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.Siemens | Lo_ParameterSource.AB_x_Logix | Lo_ParameterSource.AB_x_Smart | Lo_ParameterSource.AB_x_Classic", "")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of CANBusBlockTypes)("Lo_CANBusBlockType", "Block Type -->", "Set the Block Type For CANBus.", CANBusBlockTypes.Binary, "Visible,Lo_ParameterSource.CANBus")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_CANBusBlockNumber", "Block Number -->", "Set the CANBus Block Number.", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.CANBus", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_CANBusIndex", "Index", "Set the CANBus Index.", 1, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.CANBus", "")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_SNMPOid", "OID", $"Numeric object identifier to read, e.g. 1.3.6.1.2.1.1.3.0 (sysUpTime). Scalar objects end in .0; table cells end in the row index. MIB names are not supported.", "", ClassProperty.ePropInputType.SnmpOid, "Visible,Lo_ParameterSource.SNMP")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of SNMPValueTypes)("Lo_SNMPWriteType", "Write Type", "SNMP type used when this parameter is written. Auto uses the type the agent last returned for the OID, which is right for almost every writable object.", SNMPValueTypes.Auto, "Visible,Lo_ParameterSource.SNMP")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_KafkaTopic", "Topic", "The Kafka topic that supplies this parameter's value when the Data Source is Kafka.", "", "Visible,Lo_ParameterSource.Kafka")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_SpBClientGroupID", "Client Group ID", "Sparkplug B Client Group ID.", "", "Visible,Lo_ParameterSource.Sparkplug_x_B")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_SpBClientEdgeNodeID", "Client Edge Node ID", "Sparkplug B Client Edge Node ID.", "", "Visible,Lo_ParameterSource.Sparkplug_x_B")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_SpBClientDeviceID", "Client Device ID", "Sparkplug B Client Device ID.", "", "Visible,Lo_ParameterSource.Sparkplug_x_B")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_SpBClientMetricName", "Client Metric Name", "Sparkplug B Client Metric Name.", "", "Visible,Lo_ParameterSource.Sparkplug_x_B")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_MQTTTopic", "Topic", "The MQTT topic this parameter subscribes to for its value when the Data Source is MQTT.", "", "Visible,Lo_ParameterSource.MQTT")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of QosTypes)("Lo_MQTTQoS", "Quality Of Service", "MQTT Quality Of Service.", QosTypes.AtMostOnce, "Visible,Lo_ParameterSource.MQTT")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_MQTTTopicTimeout", "Topic Timeout", "MQTT Topic Timeout.", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.MQTT | Lo_ParameterSource.Sparkplug_x_B", "Seconds")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_MQTTIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the MQTT data.", False, "Visible,Lo_ParameterSource.MQTT")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_MQTTIncludeQuality", "Include Quality", "Include the quality In the MQTT data.", False, "Visible,Lo_ParameterSource.MQTT")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_AWSIoTGatewayTopic", "Topic", "AWS IoT Gateway Topic.", "", "Visible,Lo_ParameterSource.AWS_x_IoT_x_Gateway")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_AWSIoTGatewayTopicTimeout", "Topic Timeout", "AWS IoT Gateway Topic Timeout.", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_ParameterSource.AWS_x_IoT_x_Gateway", "Seconds")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_AWSIoTGatewayIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the AWS IoT Gateway data.", False, "Visible,Lo_ParameterSource.AWS_x_IoT_x_Gateway")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_AWSIoTGatewayIncludeQuality", "Include Quality", "Include the quality In the AWS IoT Gateway data.", False, "Visible,Lo_ParameterSource.AWS_x_IoT_x_Gateway")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_OPCAccessPath", "Access Path", "Set the OPC Access Path from a classic OPC DA Server.  Most OPC Servers Do Not require an Access Path.  It is very rare that the OPC Server needs this Property.", "", "Visible,Lo_ParameterSource.OPC")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_OPCEnableComm", "Enable by Tag -->", "Enable Or Disable OPC Classic communications based On a Tag.  When the value Of the Tag defined is True the communications To the OPC Item is enabled, When False it is disabled.", False, "Visible,Lo_ParameterSource.OPC")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_OPCEnableCommTag", "", "The Tag that will enable Or disable communications To the OPC Item When the Enable by Tag Property is enabled.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_ParameterSource.OPC & Lo_OPCEnableComm.IsChecked")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_EnableDeviceRead", "Device Read -->", "When enabled the Tag defined For the Device Read will control communications To only read the OPC Item With a SyncRead When the tag transitions from False To True.  Normal asynchronous communications is disabled If this Property is enabled.", False, "Visible,Lo_ParameterSource.OPC")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_DeviceReadTag", "", "The Tag that will cause a syncread To the OPC Item When the value transitions from False To True.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_ParameterSource.OPC & Lo_EnableDeviceRead.IsChecked")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_OPCUpdateRate", "OPC Update Rate -->", "OPC Update Rate.  Each unique rate creates an individual Group In the Server for subscription.", 1.0, "Visible,Lo_ParameterSource.OPC & !Lo_EnableDeviceRead.IsChecked", "Seconds")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of OPCUAIDTypes)("Lo_OPCUAIdType", "IdType", "OPC UA Id Type.", OPCUAIDTypes.String, "Visible,Lo_ParameterSource.OPC_x_UA")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_OPCUANodeID", "NodeId", "OPC UA NodeId.", ClassProperty.ePropInputType.OPCUABrowser, "Visible,Lo_ParameterSource.OPC_x_UA")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_OPCUANamespace", "Namespace", "OPC UA Namespace.", "", "Visible,Lo_ParameterSource.OPC_x_UA")

        ' Create a property of Boolean type for OPC UA Register Node ID
        AddBool("Lo_OPCUARegisterNodeID", "Register NodeId", "Registers the NodeId with the server for optimized reading and writing with reduced packet size in OPC UA communications.", False, "Visible,Lo_ParameterSource.OPC_x_UA")

        'Create a property of 32 bit unsigned integer type  //Use the builder to set all attributes of the property
        AddUInt32("Lo_OPCUAQueueSize", "Queue Size", "Queue Size for OPC UA Node.", 1, "Visible,Lo_ParameterSource.OPC_x_UA")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property
        AddBool("Lo_OPCUADiscardOldest", "Discard Oldest", "Discard Oldest for OPC UA Node.", True, "Visible,Lo_ParameterSource.OPC_x_UA")
        'Create a property of Double type  //Use the builder to set all attributes of the property
        AddDouble("Lo_OPCUASamplingInterval", "Sampling Interval", "Sampling Interval for OPC UA Node.", -1, "Visible,Lo_ParameterSource.OPC_x_UA", "Seconds")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes
        AddEnum(Of OPCUADataChangeTriggerTypes)("Lo_OPCUADataChangeTrigger", "Data Change Trigger", "Data Change Trigger type for OPC UA Node.", OPCUADataChangeTriggerTypes.StatusValue, "Visible,Lo_ParameterSource.OPC_x_UA")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of OPCUADeadbandTypes)("Lo_OPCUADeadbandType", "Deadband Type", "Deadband Type for OPC UA Node.", OPCUADeadbandTypes.None, "Visible,Lo_ParameterSource.OPC_x_UA")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_OPCUADeadband", "Deadband", "Deadband for OPC UA Node.", 0, "Visible,Lo_ParameterSource.OPC_x_UA & !Lo_OPCUADeadbandType.None", "")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_DriverInterfacePollingRate", "Polling Rate -->", $"Polling rate for Driver Interface item.", 1.0, "Visible,!Lo_ParameterSource.Value & !Lo_ParameterSource.Calculation & !Lo_ParameterSource.Simulation & !Lo_ParameterSource.File & !Lo_ParameterSource.OPC & !Lo_ParameterSource.OPC_x_UA & !Lo_ParameterSource.Tag & !Lo_ParameterSource.Time & !Lo_ParameterSource.System & !Lo_ParameterSource.UDP_x_Client_x_Tag & !Lo_ParameterSource.CANBus & !Lo_ParameterSource.MQTT & !Lo_ParameterSource.Sparkplug_x_B & !Lo_ParameterSource.Kafka & !Lo_ParameterSource.Azure_x_IoT & !Lo_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")

        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_DriverInterfacePublishingInterval", "Publishing Interval -->", "Publishing interval for OPC UA item.", 1.0, "Visible,Lo_ParameterSource.OPC_x_UA & !Lo_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")

        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_DriverInterfaceEnableComm", "Enable by Tag -->", "Enable or Disable communications based on a Tag.  When the value of the Tag defined is true the communications to the Item is enabled, when false it is disabled.", False, "Visible,!Lo_ParameterSource.Value & !Lo_ParameterSource.Calculation & !Lo_ParameterSource.Simulation & !Lo_ParameterSource.File & !Lo_ParameterSource.OPC & !Lo_ParameterSource.Tag & !Lo_ParameterSource.Time & !Lo_ParameterSource.System & !Lo_ParameterSource.UDP_x_Client_x_Tag & !Lo_ParameterSource.Azure_x_IoT & !Lo_ParameterSource.CANBus")

        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_DriverInterfaceEnableCommTag", "", "The Tag that will enable or disable communications to the OPC Item when the Enable by Tag property is enabled.", ClassProperty.ePropInputType.TagPicker, "Visible,!Lo_ParameterSource.Value & !Lo_ParameterSource.Calculation & !Lo_ParameterSource.Simulation & !Lo_ParameterSource.File & !Lo_ParameterSource.OPC & !Lo_ParameterSource.Tag & !Lo_ParameterSource.Time & !Lo_ParameterSource.System & !Lo_ParameterSource.UDP_x_Client_x_Tag & !Lo_ParameterSource.CANBus & !Lo_ParameterSource.Azure_x_IoT & Lo_DriverInterfaceEnableComm.IsChecked")

        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_DriverInterfaceEnableDeviceRead", "Device Read -->", "When enabled the Tag defined for the Device Read will control communications to only read the item with when the tag transitions from false to true.  Normal polling communications is disabled if this property is enabled.", False, "Visible,!Lo_ParameterSource.Value & !Lo_ParameterSource.Calculation & !Lo_ParameterSource.Simulation & !Lo_ParameterSource.File & !Lo_ParameterSource.OPC & !Lo_ParameterSource.Tag & !Lo_ParameterSource.Time & !Lo_ParameterSource.System & !Lo_ParameterSource.UDP_x_Client_x_Tag & !Lo_ParameterSource.Azure_x_IoT & !Lo_ParameterSource.CANBus & !Lo_ParameterSource.MQTT & !Lo_ParameterSource.Sparkplug_x_B & !Lo_ParameterSource.Kafka")


        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_DriverInterfaceDeviceReadTag", "", "The Tag that will cause a read for the item when the value transitions from false to true if Device Read is enabled.", ClassProperty.ePropInputType.TagPicker, "Visible,!Lo_ParameterSource.Value & !Lo_ParameterSource.Calculation & !Lo_ParameterSource.Simulation & !Lo_ParameterSource.File & !Lo_ParameterSource.OPC & !Lo_ParameterSource.Tag & !Lo_ParameterSource.Time & !Lo_ParameterSource.System & !Lo_ParameterSource.UDP_x_Client_x_Tag & !Lo_ParameterSource.CANBus & !Lo_ParameterSource.Azure_x_IoT & !Lo_ParameterSource.MQTT & !Lo_ParameterSource.Sparkplug_x_B & !Lo_ParameterSource.Kafka & Lo_DriverInterfaceEnableDeviceRead.IsChecked")

        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of SimulationTypes)("Lo_SimulationType", "Simulation Type", $"Ramp will increment in value from 0 to 99.{vbCrLf}" &
                  $"Sine will change value from -1 to 1 based on the time each 60 seconds.{vbCrLf}" &
                  $"Random will result in a random number with a range of 0 to 99{vbCrLf}" &
                  $"Toggle will transition between true and false", SimulationTypes.Ramp, "Visible,Lo_ParameterSource.Simulation")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_SimulationRate", "Simulation Rate", "The rate of value changing for Simulation data.", 1.0, "Visible,Lo_ParameterSource.Simulation", "Seconds")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_Gain", "Gain -->", $"The Gain is a multiplier to the raw incoming value except when the Data Source is Value:{vbCrLf}" &
                                         $"Value = Raw Value * Gain + Offset{vbCrLf}" &
                                         $"When writing to an item the calculation is reversed:{vbCrLf}" &
                                         $"Output Value = (Value - Offset) / Gain", 1.0, "Visible,!Lo_ParameterSource.Value & !Lo_ParameterSource.File", "")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_Offset", "Offset", $"The Offset is an addition to the raw incoming value except when the Data Source is Value:{vbCrLf}" &
                                         $"Value = Raw Value * Gain + Offset{vbCrLf}" &
                                         $"When writing to an item the calculation is reversed:{vbCrLf}" &
                                         $"Output Value = (Value - Offset) / Gain", 0.0, "Visible,!Lo_ParameterSource.Value & !Lo_ParameterSource.File", "")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_Value", "Low Limit -->", "The Low Limit when Data Source is set to Value.", 100, "Visible,Lo_ParameterSource.Value", "")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_AlarmDeadband", "Deadband", "The amount that the value must be within the limit before the alarm condition is cleared", 0, "", "")
        'Create a property of Double type  //Use the builder to set all attributes of the property

        AddDouble("Lo_OutOfRange", "Out of Range", "When the value goes below the Out of Range value the alarm limit is not evaluated and the alarm is disabled.", Double.MinValue, "", "")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_ReadOnlyValue", "Read Only", "When enabled the value of the parameter cannot be written to.", False, "Visible,!Lo_ParameterSource.Calculation & !Lo_ParameterSource.Tag & !Lo_ParameterSource.Time & !Lo_ParameterSource.System & !Lo_ParameterSource.Simulation & !Lo_ParameterSource.UDP_x_Client_x_Tag & !Lo_ParameterSource.Sparkplug_x_B")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_DateRangeDisable", "Date Disable -->", "Disable the alarm between a Start date and End date.", False, "")
        'Create a property of date type  //Use the builder to set all attributes of the property

        AddDate("Lo_DateRangeDisableStart", "Start: -->", "", "Visible,Lo_DateRangeDisable.IsChecked")
        'Create a property of date type  //Use the builder to set all attributes of the property

        AddDate("Lo_DateRangeDisableEnd", "End:", "The alarm will be disabled between the 2 dates specified.", "Visible,Lo_DateRangeDisable.IsChecked")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property

        AddBool("Lo_DailyTimeRangeDisable", "Daily Disable -->", "Disable the alarm daily between the Start Hour and Minute and the End Hour and Minute.", False, "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_DailyTimeRangeDisableStartHour", "-->", "", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_DailyTimeRangeDisable.IsChecked", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_DailyTimeRangeDisableStartMinute", ": -->", "", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_DailyTimeRangeDisable.IsChecked", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_DailyTimeRangeDisableEndHour", "to -->", "", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_DailyTimeRangeDisable.IsChecked", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property

        AddInt("Lo_DailyTimeRangeDisableEndMinute", ":", "The alarm will be disabled between the 2 times specified in hours and minutes.", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_DailyTimeRangeDisable.IsChecked", "")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_Desc", "Alarm Text", $"Alarm text to use for Alarm Logging, Alarm Notfication, and .NET and Web Alarm interface.{vbCrLf}" &
                                        $"The Alarm Text can be fixed or dynamic with the Dynamic Alarm Text attribute.", "")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes


        AddEnum(Of DynamicAlarmTextTypes)("Lo_SetAlarmTextType", "Alarm Text Type", $"The Alarm Text of an alarm message can be dynamic based on other Tag values.{vbCrLf}" &
                                        $"The following options can be used for changing the Alarm Text{vbCrLf}" &
                                        $"Static Alarm Text: No change to the alarm text is performed, the default Alarm Text is used.{vbCrLf}" &
                                        $"Prepend Alarm Text: Adds the value of the dynamic alarm text tag ahead of the base Alarm Text.{vbCrLf}" &
                                        $"Overwrite Alarm Text: Replaces the alarm text entirely with the value of the dynamic alarm text tag.{vbCrLf}" &
                                        $"Append Alarm Text: Appends the value of the dynamic alarm text after the base Alarm Text.{vbCrLf}" &
                                        $"Calculation: The alarm text is replaced with the result of a Calculation.{vbCrLf}" &
                                        $"When the alarm occurs the current value of the alarm message is locked for that instance of the alarm so when it is acknowledged or it clears the message is the same for all states.", DynamicAlarmTextTypes.Static_x_Alarm_x_Text, "")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_SetAlarmTextTag", "Dynamic Text Tag", "Set the Tag that will contain the string value to update the alarm text.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_SetAlarmTextType.Preset_x_Alarm_x_Text | Lo_SetAlarmTextType.Overwrite_x_Alarm_x_Text | Lo_SetAlarmTextType.Append_x_Alarm_x_Text")
        'Create a property of string type  //Use the builder to set all attributes of the property

        AddStr("Lo_SetAlarmTextCalculation", "Calculation", "Edit the logic equation When the Dyanmic Alarm Text is set to Calculation.  See " & OEMSettings.OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", ClassProperty.ePropInputType.CalculationEditor, "Visible,Lo_SetAlarmTextType.Calculation")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes
        AddEnum("Lo_AlarmGroup", "Group -->", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. Simply enter the new alarm group or select from the existing list of groups.  OPC, System, and Tag Client are default alarm groups used to identify system and communication alarms.", Nothing, "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property
        AddInt("Lo_AlarmPriority", "Priority", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. The valid range is from 0 to 2,147,483,647.", 0, ClassProperty.ePropInputType.TextBox, "", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property
        AddInt("Lo_AlarmDelayTime", "Time Delay", "The time delay in seconds that the alarm condition must remain active before the alarm is posted as an active alarm. The date and time when the alarm first became active is used as the alarm date and time, not the date and time it was posted as an active alarm.", 0, ClassProperty.ePropInputType.TextBox, "", "Seconds").Detail($"If you would Like the AlarmStatus parameter To be set immediately and not wait for the Time Delay use Configure-Options to set Update Alarm Status Immediately without Alarm Time Delay.")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property
        AddBool("Lo_LogAsEvent", "Log As Event", "When the Value reaches the alarm limit the event will not be indicated and recorded as an alarm with acknowledge state, but instead as an event that just records the one instance of when it reaches the alarm limit.", False, "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property
        AddInt("Lo_TimeStampOffsetHours", "Time Stamp Offset", "The amount of time to offset the alarm timestamp to match a particular time zone.  If you prefer to use Universal Time Code enable the property Use UTC Timestamp under Configure-Options-Time.", 0, ClassProperty.ePropInputType.TextBox, "", "Hours")
        'Create a property of string type  //Use the builder to set all attributes of the property
        AddStr("Lo_Units", "Units", "Engineering Units of the alarm limit and value.", "")
        'Create a property of string type   //use the builder to set all attributes of the property
        AddStr("Lo_Document", "Document", "The document path that is included in an alarm message.", ClassProperty.ePropInputType.DocumentPath, "")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property
        AddBool("Lo_IsTrendPoint", "Trend Point", "Enable Trend Point to have the Parameter available for trending from " & OEMSettings.OEM_Short_Product_Name & " Trend .NET and " & OEMSettings.OEM_Short_Product_Name & " Web Trend.   You can data log a Parameter value without trending the point If desired.", False, "")
        'Create a property of Double type  //Use the builder to set all attributes of the property
        AddDouble("Lo_HighRange", "High Range -->", "The Default Y Axis Range High For a trend pen and the high limit when Limit Writes is enabled.", 100, "", "")
        'Create a property of Double type   //use the builder to set all attributes of the property
        AddDouble("Lo_LowRange", "Low Range", "The Default Y Axis Range Low For a trend pen and the low limit when Limit Writes is enabled.", 0, "", "")
        'Create a property of Boolean type   //use the builder to set all attributes of the property
        AddBool("Lo_LimitWrites", "Limit Writes within Range", "Limit writes from users and clients within the High Range and Low Range.", False, "")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes
        AddEnum(Of SourceWhenBadTypes)("Lo_SourceValuesOnBadQuality", "Source When Bad -->", $"Allows the value and data quality to be overridden when the value quality is bad.{vbCrLf}" &
                                                  $"The following are the four (4) available options for Source When Bad:{vbCrLf}" &
                                                  $"Normal Bad Quality: When the data source is bad quality the result is bad quality. With Calculations any one of the source tags in the calculation being bad quality will cause the result to be bad quality.{vbCrLf}" &
                                                  $"Set Sources To Default Value: When the data source quality is bad the source value is overridden to be what is set as Default Value with the data type of Default Value Type. With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set to the Default Value when its individual data quality is bad. This will result in the calculation performing the equation with the remaining actual values with tags with good quality and overriding the values for the tags that are bad quality.{vbCrLf}" &
                                                  $"Hold Sources To Last Good Value:  When the data sources quality changes to bad quality the last good value will be used as the data source.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be held with its last good value when its individual data quality is bad. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with each individual tags last good quality.{vbCrLf}" &
                                                  $"Set Sources To Tag Value: When the data sources quality is bad the value from another " & OEMSettings.OEM_Product_Name & " Tag will be used.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set from the other Tag value. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with the assigned tag's value.", SourceWhenBadTypes.Normal_x_Bad_x_Quality, "Visible,!Lo_ParameterSource.Time & !Lo_ParameterSource.System & !Lo_ParameterSource.Simulation")

        'Create a property of Boolean type   //use the builder to set all attributes of the property
        AddBool("Lo_OverrideOPCQualityOnBadQuality", "Override OPC Quality When Bad", $"Forces good OPC quality onto the OPC Systems.NET OPC Server output when Source When Bad is set to anything other than Normal Bad Quality and the Data Source is an OPC Item.", True, "Visible,Lo_ParameterSource.OPC & !Lo_SourceValuesOnBadQuality.Normal_x_Bad_x_Quality").Detail($"Forces the OPC Quality that is passed onto the OPC Systems.NET OPC Server to good quality when the Data Source When Bad Quality is set to something other than the default of Normal Bad Quality and the Data Source is set to an OPC Item.")

        'Create a property of Double type  //Use the builder to set all attributes of the property
        AddDouble("Lo_DefaultValue", "Default Value", "The value to use when the Source When Bad is set to Set Sources to Default Value.  See Source When Bad for full description.", 0, "Visible,Lo_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Default_x_Value", "")

        'Create a property of string type  //Use the builder to set all attributes of the property
        AddStr("Lo_TagForSourceOnBadQuality", "Tag When Bad", "When Source When Bad is set to Set Sources To Tag Value this is the tag parameter to use for the value to set the source when the data quality is bad.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Tag_x_Value")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property
        AddBool("Lo_TimeOnAndCountEnable", "Enable Time On and Counts", $"When enabled it will keep track of how long the alarm is active and how many times it transitions from inactive to active state.{vbCrLf}" &
                                                               $"The Time On And Counts feature will keep track of the following{vbCrLf}" &
                                                               $"How Long the alarm is active for the current instance.{vbCrLf}" &
                                                               $"How Long the alarm is active for the current day.{vbCrLf}" &
                                                               $"How Long the alarm is active for Period 1.{vbCrLf}" &
                                                               $"How Long the alarm is active for Period 2.{vbCrLf}" &
                                                               $"How Long the alarm is active for all of time.{vbCrLf}" &
                                                               $"How many times the alarm state has transitioned from inactive to active for the current day.{vbCrLf}" &
                                                               $"How many times the alarm state has transitioned from inactive to active for Period 1.{vbCrLf}" &
                                                               $"How many times the alarm state has transitioned from inactive to active for Period 2.{vbCrLf}" &
                                                               $"How many times the alarm state has transitioned from inactive to active For all of time.", False, "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property
        AddInt("Lo_TimeOnAndCountCurrentDayResetHour", "Daily Reset -->", "", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_TimeOnAndCountEnable.IsChecked", "")
        'Create a property of 32 bit integer type  //Use the builder to set all attributes of the property
        AddInt("Lo_TimeOnAndCountCurrentDayResetMinute", ":", "The time of day that the Time On and Counts is reset for the time and counts for the Current Day.", 0, ClassProperty.ePropInputType.TextBox, "Visible,Lo_TimeOnAndCountEnable.IsChecked", "")
        'Create a property of type Enum    //enums allow multiple state properties; use the builder to set attributes

        AddEnum(Of TimeOnTypes)("Lo_TimeOnUnits", "Time On Units", "The Time On values can be returned as Hours, Minutes, or Seconds", TimeOnTypes.Hours, "Visible,Lo_TimeOnAndCountEnable.IsChecked")
        'Create a property of Double type  //Use the builder to set all attributes of the property
        AddDouble("Lo_TimeOnAndCountPeriod1Minutes", "Period 1 -->", $"The total time in minutes to track for Period 1 of Time On and Counts.", 0, "Visible,Lo_TimeOnAndCountEnable.IsChecked", "Minutes")
        'Create a property of Double type  //Use the builder to set all attributes of the property
        AddDouble("Lo_TimeOnAndCountPeriod2Minutes", "Period 2", $"The total time in minutes to track for Period 2 of Time On and Counts.", 0, "Visible,Lo_TimeOnAndCountEnable.IsChecked", "Minutes")
        'Create a property of Boolean type  //Use the builder to set all attributes of the property
        AddBool("Lo_ResetTimeOnAndCount", "Reset Time On and Counts Tag -->", "When enabled the Time On and Counts totals are reset when the Boolean Tag defined transitions from False to True.", False, "Visible,Lo_TimeOnAndCountEnable.IsChecked")
        'Create a property of string type  //Use the builder to set all attributes of the property
        AddStr("Lo_ResetTimeOnAndCountTag", "", "The Boolean Tag that will reset the Time On and Counts totals when its value transitions from False to True.", ClassProperty.ePropInputType.TagPicker, "Visible,Lo_TimeOnAndCountEnable.IsChecked & Lo_ResetTimeOnAndCount.IsChecked")

        ' This closes the tab opened by BeginTab("TabLo", "Low", ...), and it is given the
        ' title "Low" rather than the key "TabLo". Every property added between the two calls
        ' belongs to the Low tab, including the driver properties added inside the lock.
        ' Anything added after this call falls outside it.
        EndTab("Low")
    End Sub

End Class
