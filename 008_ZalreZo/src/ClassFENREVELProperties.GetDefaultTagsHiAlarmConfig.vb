' Builds the property definitions for a tag's High alarm limit tab: how the alarm is enabled,
' where the limit value comes from, the connection settings for each source, and alarm behaviour
' such as deadband, disable windows, text, grouping, trending and bad-quality handling. Each
' helper call gets a name starting with "Hi_", a label, help text, usually a default, and a
' visibility rule. A rule starts with "Visible," and tests other Hi_ properties with &, |, ! and
' parentheses, using Name.IsChecked for booleans and Name.Option for enum choices.
' Driver-interface properties come at run time from parallel lists on m_UDIDriverSDK. Their
' binding strings are rewritten with the Hi_ prefix and the driver name, and the properties are
' appended to m_TagProps while a lock is held.
Imports BrateRa
Imports FENREVELDef

Partial Public Class ClassOASProperties

    ''' <summary>
    ''' Visibility rules refer to other properties by their full Hi_ name. Renaming a property
    ''' therefore means editing every rule that mentions it; Hi_ParameterSource alone appears in
    ''' dozens of rules.
    ''' </summary>
    Private Sub GetDefaultTagsHiAlarmConfig(ByVal versionNumber As Integer)

        ' The label "High" is passed again to EndTab at the end of the method, and the two calls
        ' bracket every property of this tab. New High properties belong between them.
        BeginTab("TabHi", "High", "appbar.Alarm.png", "")

        ' The fixed Enable checkbox is hidden while Hi_AlarmEnableWithTag is checked. The tag
        ' field and the On-False option below show only in that state. As a result, the editor
        ' shows either the fixed switch or the tag-controlled switch, never both.
        AddBool("Hi_AlarmEnable", "Enable Alarm -->", "Each Tag has a High Limit Parameter which acts as the Tag's High Alarm Limit for evaluating alarm conditions from the Value Parameter.  If the value of the Value Parameter exceeds the High Limit the Tag is considered to be in a High alarm condition.  A license of .NET Alarm or Web Alarm is required for this the alarm limit to execute.", False, "Visible,!Hi_AlarmEnableWithTag.IsChecked")
        ' This call has an empty rule, so it carries no visibility condition. It is the toggle
        ' that the three neighbouring properties test with IsChecked.
        AddBool("Hi_AlarmEnableWithTag", "Enable with Tag -->", "When enabled a Boolean Tag defined controls if the alarm limit is enabled.", False, "")
        ' This AddStr passes an input type but no default value, unlike the overload used for
        ' Hi_DataQuality, which takes a default before the input type.
        AddStr("Hi_AlarmEnableTag", "", "Tag that will control when the alarm limit is enabled.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_AlarmEnableWithTag.IsChecked")
        AddBool("Hi_AlarmEnableWithTagOnFalse", "Enable On False", "Alarm will be enabled when tag value is false instead of true.", False, "Visible,Hi_AlarmEnableWithTag.IsChecked")
        AddBool("Hi_LatchEnable", "Enable Latch", "When Latch Enable is set to true each alarm instance will latch in the active state and will only return to normal when HighAlarmLatchReset is set to true after the alarm has returned to normal.", False, "")
        ' This selector drives most rules in the tab, and its default option is "Value". The rules
        ' write its options with _x_ wherever the help text shows a space, for example
        ' UDP_x_Client_x_Tag and Azure_x_IoT. The driver loop further down also tests it with each
        ' driver's name.
        AddEnum("Hi_ParameterSource", "Alarm Limit Source -->", "The source of where the value for the limit will come from. The Data Source can be set to one of the following types:" & vbCrLf &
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
        ' This field is read only and starts as "Uncertain". Its help text says it is refreshed
        ' only when a tag is selected, not continuously.
        AddStr("Hi_DataQuality", "Quality", "The data quality Of the alarm limit value." & vbCrLf & "This status only updates when you first select the Tag." & vbCrLf & "To refresh click on another Tag then back to this one.", "Uncertain", ClassProperty.ePropInputType.ReadOnly, "")
        ' The help text includes configFilesDir three times, read when this line runs, so the
        ' directory shown to the user is whatever that value holds at build time. The property
        ' shows only for the File source and defaults to Text.
        AddEnum(Of DataSourcesFile)("Hi_ParameterSourceFile", "File Type", "Select the file type When the Data Source is set to File" & vbCrLf &
                "FileBinary: Reads value from binary file with the file name of the full tag path And parameter name And extension .bin located in the directory " & configFilesDir & ". " &
                "When value is written to Tag the file will be updated with New value." & vbCrLf &
                "FileText: Reads value from text file with the file name of the full tag path And parameter name And extension .txt located in the directory " & configFilesDir & ". " &
                "When value is written to Tag the file will be updated with New value." & vbCrLf &
                "FileXML: Reads value from xml file With the file name Of the full tag path And parameter name And extension .xml located In the directory " & configFilesDir & ". When value is written To Tag the file will be updated With New value.", DataSourcesFile.Text, "Visible,Hi_ParameterSource.File")
        ' AddEnum returns an object whose Detail call attaches the longer text below. The short
        ' help stays the summary, and the option-by-option list lives in Detail.
        AddEnum(Of DataSourcesTime)("Hi_ParameterSourceTime", "Time Type", "The date/time value to read when the Data Source is Time. All Time values are read-only.", DataSourcesTime.Date_x_Time_x_String, "Visible,Hi_ParameterSource.Time").
            Detail("Select the Date And time type When the Data Source is set to Time" & vbCrLf &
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
        ' This counter selector shows only for the System source. Only the four disk counters
        ' listed in the next rule also need a drive.
        AddEnum(Of DataSourcesSystem)("Hi_ParameterSourceSystem", "System Counter", "Select which system performance counter feeds this parameter when the Data Source is set to System. All System counters are read only; disk counters require a Drive selection.", DataSourcesSystem.CPU_x_Percent, "Visible,Hi_ParameterSource.System")
        ' The parentheses group the four disk counters, so the drive shows only when the source is
        ' System and one of those counters is chosen. Without them, & would apply only to the
        ' first counter.
        AddEnum(Of ClassParameterSystemTag.SystemDriveTypes)("Hi_SystemDrive", "Drive", "Select the drive for the disk counter. Windows maps Drive C..Z to letters C:..Z:; Linux maps them in order to detected fixed mounts (see startup log).", ClassParameterSystemTag.SystemDriveTypes.DriveC, "Visible,Hi_ParameterSource.System & (Hi_ParameterSourceSystem.Disk_x_Free_x_Percent | Hi_ParameterSourceSystem.Disk_x_Free_x_Bytes | Hi_ParameterSourceSystem.Disk_x_Total_x_Bytes | Hi_ParameterSourceSystem.Disk_x_Used_x_Percent)")
        ' This read-only note uses the same text as both label and default value. It shows only
        ' for Azure_x_IoT, which has no read settings of its own on this tab.
        AddStr("Hi_AzureLabel", "Azure IoT can only be set as a destination." & vbCrLf & "See: https://docs.vendor.example/getting-started/getting-started-azure-iot-data-hub/", "", "Azure IoT can only be set as a destination." & vbCrLf & "See: https://docs.vendor.example/getting-started/getting-started-azure-iot-data-hub/", ClassProperty.ePropInputType.ReadOnly, "Visible,Hi_ParameterSource.Azure_x_IoT")

        ' The driver selector is hidden for nine built-in sources. Its exclusion list differs from
        ' the polling-rate and device-read lists further down, which also exclude sources such as
        ' OPC_x_UA, MQTT and Kafka. Adding a new built-in source means reviewing each of these
        ' negative lists one by one.
        AddEnum("Hi_DriverInterface", "Select Driver Interface", "Select the defined Driver Interface For the Data Source selected.", Nothing, "Visible,!Hi_ParameterSource.Value & !Hi_ParameterSource.Calculation & !Hi_ParameterSource.Simulation & !Hi_ParameterSource.File & !Hi_ParameterSource.OPC & !Hi_ParameterSource.Tag & !Hi_ParameterSource.Time & !Hi_ParameterSource.System & !Hi_ParameterSource.UDP_x_Client_x_Tag")


        ' The lock on m_AllDriversConfig is held for the whole loop. Any writer that takes the
        ' same lock therefore cannot change the driver lists while index i is used across them.
        SyncLock m_UDIDriverSDK.m_AllDriversConfig
            ' The count comes from AllTagUDIDriverNamesList, but the same index i reads about nine
            ' other lists. Every list must have at least that many entries and keep the same
            ' order, or the wrong data is paired or an index error is raised.
            For i As Integer = 0 To m_UDIDriverSDK.AllTagUDIDriverNamesList.Count - 1

                ' This is the raw visibility rule supplied by the driver for its i-th property.
                ' The code below turns it into a suffix that is appended after the source test.
                Dim AllTagsUDIVisibilityString As String = m_UDIDriverSDK.AllTagUDIPropertyBindingList(i)

                ' An empty binding leaves the suffix empty. The property's rule is then just
                ' "Visible,Hi_ParameterSource." followed by the driver name.
                If AllTagsUDIVisibilityString <> "" Then

                    If AllTagsUDIVisibilityString.StartsWith("Visible,") Then
                        AllTagsUDIVisibilityString = AllTagsUDIVisibilityString.Remove(0, 8)
                    End If

                    ' Spaces are replaced before splitting, so they survive as "_+_" inside the
                    ' terms. For example, "A & B" becomes "A_+_&_+_B" and splits into "A_+_" and
                    ' "_+_B". Bindings written without spaces pass through unchanged.
                    AllTagsUDIVisibilityString = AllTagsUDIVisibilityString.Replace(" ", "_+_")

                    ' The split on "|" yields the OR blocks; a binding with no "|" gives a single
                    ' block. Because of this split, "&" binds more tightly than "|" in driver
                    ' bindings.
                    Dim UDIVisBlocks() As String = AllTagsUDIVisibilityString.Split("|")

                    AllTagsUDIVisibilityString = " & "

                    ' XX counts the OR blocks already written and ZZ is the current block. XX's
                    ' value after the loop equals the number of blocks.
                    Dim XX As Integer = 0
                    Dim ZZ As String = ""

                    For Each ZZ In UDIVisBlocks

                        ' An opening parenthesis is written only when there are several blocks, so
                        ' the whole OR group sits under the leading "&". Example: with blocks A&B
                        ' and C, the output so far is " & (".
                        If XX = 0 AndAlso UDIVisBlocks.GetLength(0) > 1 Then
                            AllTagsUDIVisibilityString += "("
                        End If
                        ' Every block after the first is preceded by " | ". Combined with the
                        ' parenthesis above, this rebuilds the driver's OR structure.
                        If XX > 0 Then
                            AllTagsUDIVisibilityString += (" | ")
                        End If

                        ' Each OR block is split on "&" into terms that must all hold. A block
                        ' with no "&" is a single term.
                        Dim UDIVisTerms() As String = ZZ.Split("&")
                        Dim YYString As String
                        Dim YY As Integer = 0

                        For Each YYString In UDIVisTerms

                            ' A block with more than one term gets its own parentheses, so its AND
                            ' group stays together when joined with " | ".
                            If YY = 0 AndAlso UDIVisTerms.GetLength(0) > 1 Then
                                AllTagsUDIVisibilityString += "("
                            End If
                            If YY > 0 Then
                                AllTagsUDIVisibilityString += (" & ")
                            End If

                            ' Each term becomes "Hi_" + driver name + "__" + term. For a driver
                            ' named Drv and binding "Visible,A&B|C", the suffix grows to " &
                            ' ((Hi_Drv__A & Hi_Drv__B) | Hi_Drv__C)".
                            AllTagsUDIVisibilityString += ("Hi_" & CStr(m_UDIDriverSDK.AllTagUDIDriverNamesList(i)) & "__" & YYString)
                            YY = YY + 1
                        Next

                        If YY > 1 Then
                            AllTagsUDIVisibilityString += ")"
                        End If
                        XX = XX + 1
                    Next

                    If XX > 1 Then
                        AllTagsUDIVisibilityString += ")"
                    End If

                End If

                ' The property name is "Hi_" plus the driver's property name. The input type is
                ' cast to ePropInputType and the units are converted with CStr. With the example
                ' above, the rule becomes "Visible,Hi_ParameterSource.Drv & ((Hi_Drv__A &
                ' Hi_Drv__B) | Hi_Drv__C)", so it shows only when Drv is the selected source.
                Dim tmpProp As New BrateRa.ClassProperty("Hi_" & CStr(m_UDIDriverSDK.AllTagUDIPropertyNamesList(i)), m_UDIDriverSDK.AllTagUDIPropertyDescList(i), m_UDIDriverSDK.AllTagUDIPropertyHelpList(i), m_UDIDriverSDK.AllTagUDIPropertyTypeList(i), m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(i),
                                                                   CType(m_UDIDriverSDK.AllTagUDIPropertyInputTypeList(i), ClassProperty.ePropInputType), "Visible,Hi_ParameterSource." & CStr(m_UDIDriverSDK.AllTagUDIDriverNamesList(i)) & AllTagsUDIVisibilityString, CStr(m_UDIDriverSDK.AllTagUDIPropertyUnitsList(i)))
                ' Driver properties are added directly to m_TagProps instead of through the Add
                ' helpers. They are placed between the driver selector and the built-in source
                ' fields that follow.
                m_TagProps.Add(tmpProp)
            Next
        End SyncLock

        ' The UDP client item, Calculation, Tag and OPC fields each use a dedicated input type and
        ' show only for their own source. None of these calls passes a default value.
        AddStr("Hi_UDPClientItem", "Tag", "The Tag In the broadcasting service To receive the value When Using one way UDP Broadcast feature.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_ParameterSource.UDP_x_Client_x_Tag")
        AddStr("Hi_Calculation", "Calculation", "Edit the logic equation When the Data Source is set to Calculation.  See " & OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", ClassProperty.ePropInputType.Calculation, "Visible,Hi_ParameterSource.Calculation")
        AddStr("Hi_TagClientItem", "Tag", "Specify a local or remote Tag To receive the value from when the Data Source is set to Tag.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_ParameterSource.Tag")
        AddStr("Hi_OPCItem", "OPC Item", "Set the OPC Item from a classic OPC DA Server.", ClassProperty.ePropInputType.OPCItemProperty, "Visible,Hi_ParameterSource.OPC")
        ' The three Database strings (table, where, order by) follow the same pattern. A fixed
        ' text field is paired with a "with Tag" toggle and a tag field that shows only when the
        ' source is Database and the toggle is checked.
        AddStr("Hi_TableName", "Table or View", "The Table Name or View to use when Data Source is set to Database.", "", "Visible,Hi_ParameterSource.Database")
        AddBool("Hi_UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.", False, "Visible,Hi_ParameterSource.Database")
        AddStr("Hi_TagForTableName", "", "The Tag and parameter that will specify the name of the Table of View when Set Table Name with Tag is enabled.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_ParameterSource.Database & Hi_UseTagValueForTableName.IsChecked")
        AddStr("Hi_FieldName", "Field Name", "The column name to read the value from or write the value to.", "", "Visible,Hi_ParameterSource.Database")
        AddEnum(Of DBFieldTypes)("Hi_FieldDataType", "Field Data Type", "The data type of the field.", DBFieldTypes.Double, "Visible,Hi_ParameterSource.Database")
        AddStr("Hi_WhereString", "Where String", "The filter condition to specify which row to read and update.  When writing values all row matching where statement will be updated.", "", "Visible,Hi_ParameterSource.Database")
        AddBool("Hi_UseTagValueForWhereString", "Set Where String with Tag -->", "When enabled the Where String can be dynamically set with a Tag Parameter value.", False, "Visible,Hi_ParameterSource.Database")
        AddStr("Hi_TagForWhereString", "", "The Tag and parameter that will specify the Where String when Set Where String with Tag is enabled.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_ParameterSource.Database & Hi_UseTagValueForWhereString.IsChecked")
        AddStr("Hi_OrderByString", "Order By String", "The condition order the records to use top 1 when reading.", "", "Visible,Hi_ParameterSource.Database")
        AddBool("Hi_UseTagValueForOrderByString", "Set Order By String with Tag -->", "When enabled the Order By String can be dynamically set with a Tag Parameter value.", False, "Visible,Hi_ParameterSource.Database")
        AddStr("Hi_TagForOrderByString", "", "The Tag and parameter that will specify the Order By String when Set Order By String with Tag is enabled.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_ParameterSource.Database & Hi_UseTagValueForOrderByString.IsChecked")
        ' The device address is created with AddInt16 rather than AddInt, with default 1, and
        ' shows only for Modbus.
        AddInt16("Hi_ModbusDeviceAddress", "Device Address", "Set the Modbus Device Address.", 1, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.Modbus", "")
        AddEnum(Of ModbusMemoryTypes)("Hi_ModbusMemoryType", "Memory Type -->", "Set the Modbus Memory Type", ModbusMemoryTypes.Holding_x_Register, "Visible,Hi_ParameterSource.Modbus")
        AddInt("Hi_ModbusAddress", "Address", "Modbus address of point.  Use Zero Based Addressing to offset the address by 1." & vbCrLf &
               "The Memory Type selected will automatically add the necessary base address.  For example to address 40,000 set the Memory Type to Holding Register and the Address as 1." & vbCrLf &
               "Extended Addressing is also supported", 1, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.Modbus", "")
        AddEnum(Of ModbusDataTypes)("Hi_ModbusDataType", "Modbus Data Type", "How the raw Modbus register bytes are interpreted for this point - integer, floating point, boolean, or string.", ModbusDataTypes.Int16, "Visible,Hi_ParameterSource.Modbus")
        ' Bit position applies only when a Modbus integer type is read as a boolean. The rule
        ' lists the three "As Boolean" types, grouped in parentheses under the Modbus test.
        AddInt("Hi_ModbusBitPosition", "Bit Position -->", "Bit position within Integer.", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.Modbus & (Hi_ModbusDataType.Int16_x_As_x_Boolean | Hi_ModbusDataType.Int32_x_As_x_Boolean | Hi_ModbusDataType.Int64_x_As_x_Boolean)", "")
        ' The word count for strings defaults to 2 and shows only when the Modbus data type is
        ' StringType.
        AddInt("Hi_ModbusNumberOfWordsForString", "Number Of Words", "The length Of the Modbus String When the Modbus Data Type is set to String.", 2, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.Modbus & Hi_ModbusDataType.StringType", "")
        AddBool("Hi_ModbusZeroBasedAddressing", "Zero Based Address -->", "When enabled subtracts 1 from address before communicating To device.", True, "Visible,Hi_ParameterSource.Modbus")
        AddBool("Hi_ModbusLittleEndian", "Little-Endian -->", "Reverse word order for 64 bit values.", False, "Visible,Hi_ParameterSource.Modbus")
        AddBool("Hi_ModbusWordSwap", "Word Swap -->", "Swaps Modbus words.", False, "Visible,Hi_ParameterSource.Modbus")
        AddBool("Hi_ModbusByteSwap", "Byte Swap", "Swaps Modbus bytes.", False, "Visible,Hi_ParameterSource.Modbus")
        ' The packet limits depend on the memory type. Words per packet (default 125) apply to the
        ' two register types, and bits per packet (default 2000) apply to the two status and coil
        ' types, so only one limit shows at a time.
        AddInt("Hi_ModbusMaxWordsPerPacket", "Max Words per Packet", "The maximum number of words per packet.", 125, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.Modbus & (Hi_ModbusMemoryType.Holding_x_Register | Hi_ModbusMemoryType.Input_x_Register)", "")
        AddInt("Hi_ModbusMaxBitsPerPacket", "Max Bits per Packet", "The maximum number of bits per packet.", 2000, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.Modbus & (Hi_ModbusMemoryType.Coil_x_Status | Hi_ModbusMemoryType.Input_x_Status)", "")

        ' This rule is a plain OR of the three AB sources with no leading & term, so the address
        ' shows for any of them. The Logix data type below leaves out AB_x_Classic.
        AddStr("Hi_ABAddress", "Address", "The Allen Bradley variable address.", ClassProperty.ePropInputType.AllenBradleyAddress, "Visible,Hi_ParameterSource.AB_x_Logix | Hi_ParameterSource.AB_x_Smart | Hi_ParameterSource.AB_x_Classic")
        AddEnum(Of ABLogixDataTypes)("Hi_ABLogixDataType", "AB Data Type", "Set the Data Type For AB Logix.  Use AUTO If you are uncertain Of your data type.", ABLogixDataTypes.AUTO, "Visible,Hi_ParameterSource.AB_x_Logix | Hi_ParameterSource.AB_x_Smart")
        AddStr("Hi_SiemensAddress", "Address", "The Siemens variable address.  See " & OEM_Help_Web_Page & "Data Sources-Siemens-Siemens Address Syntax For address syntax.", "Visible,Hi_ParameterSource.Siemens")
        AddEnum(Of SiemensDataTypes)("Hi_SiemensDataType", "Siemens Data Type -->", "Set the Data Type For Siemens.", SiemensDataTypes.Int16, "Visible,Hi_ParameterSource.Siemens")
        ' The string length defaults to 254 and needs both the Siemens source and the String data
        ' type.
        AddInt("Hi_SiemensStringLength", "String Length -->", "The length Of the Siemens String When the Siemens Data Type is set to String.", 254, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.Siemens & Hi_SiemensDataType.String", "")
        ' One array-length property is shared by the Siemens source and all three AB sources, so
        ' changing its rule affects all four.
        AddInt("Hi_ArrayLength", "Array Length", "The length Of the Array.", 1, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.Siemens | Hi_ParameterSource.AB_x_Logix | Hi_ParameterSource.AB_x_Smart | Hi_ParameterSource.AB_x_Classic", "")
        AddEnum(Of CANBusBlockTypes)("Hi_CANBusBlockType", "Block Type -->", "Set the Block Type For CANBus.", CANBusBlockTypes.Binary, "Visible,Hi_ParameterSource.CANBus")
        AddInt("Hi_CANBusBlockNumber", "Block Number -->", "Set the CANBus Block Number.", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.CANBus", "")
        AddInt("Hi_CANBusIndex", "Index", "Set the CANBus Index.", 1, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.CANBus", "")
        ' The OID uses the SNMPOIDProperty input type and defaults to an empty string. Only the
        ' SNMP source shows it.
        AddStr("Hi_SNMPOid", "OID", "Numeric object identifier to read, e.g. 1.3.6.1.2.1.1.3.0 (sysUpTime). Scalar objects end in .0; table cells end in the row index. MIB names are not supported.", "", ClassProperty.ePropInputType.SNMPOIDProperty, "Visible,Hi_ParameterSource.SNMP")
        AddEnum(Of SNMPValueTypes)("Hi_SNMPWriteType", "Write Type", "SNMP type used when this parameter is written. Auto uses the type the agent last returned for the OID, which is right for almost every writable object.", SNMPValueTypes.Auto, "Visible,Hi_ParameterSource.SNMP")
        AddStr("Hi_KafkaTopic", "Topic", "The Kafka topic that supplies this parameter's value when the Data Source is Kafka.", "", "Visible,Hi_ParameterSource.Kafka")
        AddStr("Hi_SpBClientGroupID", "Client Group ID", "Sparkplug B Client Group ID.", "", "Visible,Hi_ParameterSource.Sparkplug_x_B")
        AddStr("Hi_SpBClientEdgeNodeID", "Client Edge Node ID", "Sparkplug B Client Edge Node ID.", "", "Visible,Hi_ParameterSource.Sparkplug_x_B")
        AddStr("Hi_SpBClientDeviceID", "Client Device ID", "Sparkplug B Client Device ID.", "", "Visible,Hi_ParameterSource.Sparkplug_x_B")
        AddStr("Hi_SpBClientMetricName", "Client Metric Name", "Sparkplug B Client Metric Name.", "", "Visible,Hi_ParameterSource.Sparkplug_x_B")
        AddStr("Hi_MQTTTopic", "Topic", "The MQTT topic this parameter subscribes to for its value when the Data Source is MQTT.", "", "Visible,Hi_ParameterSource.MQTT")
        AddEnum(Of QosTypes)("Hi_MQTTQoS", "Quality Of Service", "MQTT Quality Of Service.", QosTypes.AtMostOnce, "Visible,Hi_ParameterSource.MQTT")
        ' The topic timeout is shared by MQTT and Sparkplug_x_B and is measured in Seconds.
        ' Default 0.
        AddInt("Hi_MQTTTopicTimeout", "Topic Timeout", "MQTT Topic Timeout.", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.MQTT | Hi_ParameterSource.Sparkplug_x_B", "Seconds")
        AddBool("Hi_MQTTIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the MQTT data.", False, "Visible,Hi_ParameterSource.MQTT")
        AddBool("Hi_MQTTIncludeQuality", "Include Quality", "Include the quality In the MQTT data.", False, "Visible,Hi_ParameterSource.MQTT")
        AddStr("Hi_AWSIoTGatewayTopic", "Topic", "AWS IoT Gateway Topic.", "", "Visible,Hi_ParameterSource.AWS_x_IoT_x_Gateway")
        AddInt("Hi_AWSIoTGatewayTopicTimeout", "Topic Timeout", "AWS IoT Gateway Topic Timeout.", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_ParameterSource.AWS_x_IoT_x_Gateway", "Seconds")
        AddBool("Hi_AWSIoTGatewayIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the AWS IoT Gateway data.", False, "Visible,Hi_ParameterSource.AWS_x_IoT_x_Gateway")
        AddBool("Hi_AWSIoTGatewayIncludeQuality", "Include Quality", "Include the quality In the AWS IoT Gateway data.", False, "Visible,Hi_ParameterSource.AWS_x_IoT_x_Gateway")
        AddStr("Hi_OPCAccessPath", "Access Path", "Set the OPC Access Path from a classic OPC DA Server.  Most OPC Servers Do Not require an Access Path.  It is very rare that the OPC Server needs this Property.", "", "Visible,Hi_ParameterSource.OPC")
        ' The OPC enable-by-tag and device-read toggles each reveal their own tag field. Both tag
        ' fields need the OPC source and their toggle checked.
        AddBool("Hi_OPCEnableComm", "Enable by Tag -->", "Enable Or Disable OPC Classic communications based On a Tag.  When the value Of the Tag defined is True the communications To the OPC Item is enabled, When False it is disabled.", False, "Visible,Hi_ParameterSource.OPC")
        AddStr("Hi_OPCEnableCommTag", "", "The Tag that will enable Or disable communications To the OPC Item When the Enable by Tag Property is enabled.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_ParameterSource.OPC & Hi_OPCEnableComm.IsChecked")
        AddBool("Hi_EnableDeviceRead", "Device Read -->", "When enabled the Tag defined For the Device Read will control communications To only read the OPC Item With a SyncRead When the tag transitions from False To True.  Normal asynchronous communications is disabled If this Property is enabled.", False, "Visible,Hi_ParameterSource.OPC")
        AddStr("Hi_DeviceReadTag", "", "The Tag that will cause a syncread To the OPC Item When the value transitions from False To True.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_ParameterSource.OPC & Hi_EnableDeviceRead.IsChecked")
        ' The OPC update rate is hidden once Device Read is checked, so the rate and the triggered
        ' read are never edited together.
        AddDouble("Hi_OPCUpdateRate", "OPC Update Rate -->", "OPC Update Rate.  Each unique rate creates an individual Group In the Server for subscription.", 1, "Visible,Hi_ParameterSource.OPC & !Hi_EnableDeviceRead.IsChecked", "Seconds")

        AddEnum(Of OPCUAIDTypes)("Hi_OPCUAIdType", "IdType", "OPC UA Id Type.", OPCUAIDTypes.String, "Visible,Hi_ParameterSource.OPC_x_UA")
        AddStr("Hi_OPCUANodeID", "NodeId", "OPC UA NodeId.", ClassProperty.ePropInputType.OPCUANodeID, "Visible,Hi_ParameterSource.OPC_x_UA")

        AddStr("Hi_OPCUANamespace", "Namespace", "OPC UA Namespace.", "", "Visible,Hi_ParameterSource.OPC_x_UA")
        AddBool("Hi_OPCUARegisterNodeID", "Register NodeId", "Registers the NodeId with the server for optimized reading and writing with reduced packet size in OPC UA communications.", False, "Visible,Hi_ParameterSource.OPC_x_UA")
        AddUInt32("Hi_OPCUAQueueSize", "Queue Size", "Queue Size for OPC UA Node.", 1, "Visible,Hi_ParameterSource.OPC_x_UA")
        AddBool("Hi_OPCUADiscardOldest", "Discard Oldest", "Discard Oldest for OPC UA Node.", True, "Visible,Hi_ParameterSource.OPC_x_UA")
        ' Sampling interval defaults to -1 and is in Seconds. Every OPC UA setting here depends
        ' only on the OPC_x_UA source.
        AddDouble("Hi_OPCUASamplingInterval", "Sampling Interval", "Sampling Interval for OPC UA Node.", -1, "Visible,Hi_ParameterSource.OPC_x_UA", "Seconds")
        AddEnum(Of OPCUADataChangeTriggerTypes)("Hi_OPCUADataChangeTrigger", "Data Change Trigger", "Data Change Trigger type for OPC UA Node.", OPCUADataChangeTriggerTypes.StatusValue, "Visible,Hi_ParameterSource.OPC_x_UA")
        AddEnum(Of OPCUADeadbandTypes)("Hi_OPCUADeadbandType", "Deadband Type", "Deadband Type for OPC UA Node.", OPCUADeadbandTypes.None, "Visible,Hi_ParameterSource.OPC_x_UA")
        ' The deadband value is hidden while the deadband type is None, its default, so it appears
        ' only after a deadband type is chosen.
        AddDouble("Hi_OPCUADeadband", "Deadband", "Deadband for OPC UA Node.", 0.0, "Visible,Hi_ParameterSource.OPC_x_UA & !Hi_OPCUADeadbandType.None", "")

        ' The polling rate excludes fifteen sources and is also hidden when the driver device read
        ' is checked. Its list is longer than the driver selector's: it also excludes OPC_x_UA,
        ' CANBus, MQTT, Sparkplug_x_B, Kafka and Azure_x_IoT.
        AddDouble("Hi_DriverInterfacePollingRate", "Polling Rate -->", "Polling rate for Driver Interface item.", 1, "Visible,!Hi_ParameterSource.Value & !Hi_ParameterSource.Calculation & !Hi_ParameterSource.Simulation & !Hi_ParameterSource.File & !Hi_ParameterSource.OPC & !Hi_ParameterSource.OPC_x_UA & !Hi_ParameterSource.Tag & !Hi_ParameterSource.Time & !Hi_ParameterSource.System & !Hi_ParameterSource.UDP_x_Client_x_Tag & !Hi_ParameterSource.CANBus & !Hi_ParameterSource.MQTT & !Hi_ParameterSource.Sparkplug_x_B & !Hi_ParameterSource.Kafka & !Hi_ParameterSource.Azure_x_IoT & !Hi_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")
        AddDouble("Hi_DriverInterfacePublishingInterval", "Publishing Interval -->", "Publishing interval for OPC UA item.", 1, "Visible,Hi_ParameterSource.OPC_x_UA & !Hi_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")

        AddBool("Hi_DriverInterfaceEnableComm", "Enable by Tag -->", "Enable or Disable communications based on a Tag.  When the value of the Tag defined is true the communications to the Item is enabled, when false it is disabled.", False, "Visible,!Hi_ParameterSource.Value & !Hi_ParameterSource.Calculation & !Hi_ParameterSource.Simulation & !Hi_ParameterSource.File & !Hi_ParameterSource.OPC & !Hi_ParameterSource.Tag & !Hi_ParameterSource.Time & !Hi_ParameterSource.System & !Hi_ParameterSource.UDP_x_Client_x_Tag & !Hi_ParameterSource.Azure_x_IoT & !Hi_ParameterSource.CANBus")
        AddStr("Hi_DriverInterfaceEnableCommTag", "", "The Tag that will enable or disable communications to the OPC Item when the Enable by Tag property is enabled.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,!Hi_ParameterSource.Value & !Hi_ParameterSource.Calculation & !Hi_ParameterSource.Simulation & !Hi_ParameterSource.File & !Hi_ParameterSource.OPC & !Hi_ParameterSource.Tag & !Hi_ParameterSource.Time & !Hi_ParameterSource.System & !Hi_ParameterSource.UDP_x_Client_x_Tag  & !Hi_ParameterSource.CANBus & !Hi_ParameterSource.Azure_x_IoT & Hi_DriverInterfaceEnableComm.IsChecked")
        AddBool("Hi_DriverInterfaceEnableDeviceRead", "Device Read -->", "When enabled the Tag defined for the Device Read will control communications to only read the item with when the tag transitions from false to true.  Normal polling communications is disabled if this property is enabled.", False, "Visible,!Hi_ParameterSource.Value & !Hi_ParameterSource.Calculation & !Hi_ParameterSource.Simulation & !Hi_ParameterSource.File & !Hi_ParameterSource.OPC & !Hi_ParameterSource.Tag & !Hi_ParameterSource.Time & !Hi_ParameterSource.System & !Hi_ParameterSource.UDP_x_Client_x_Tag & !Hi_ParameterSource.Azure_x_IoT & !Hi_ParameterSource.CANBus & !Hi_ParameterSource.MQTT & !Hi_ParameterSource.Sparkplug_x_B & !Hi_ParameterSource.Kafka")
        AddStr("Hi_DriverInterfaceDeviceReadTag", "", "The Tag that will cause a read for the item when the value transitions from false to true if Device Read is enabled.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,!Hi_ParameterSource.Value & !Hi_ParameterSource.Calculation & !Hi_ParameterSource.Simulation & !Hi_ParameterSource.File & !Hi_ParameterSource.OPC & !Hi_ParameterSource.Tag & !Hi_ParameterSource.Time & !Hi_ParameterSource.System & !Hi_ParameterSource.UDP_x_Client_x_Tag & !Hi_ParameterSource.CANBus & !Hi_ParameterSource.Azure_x_IoT & !Hi_ParameterSource.MQTT & !Hi_ParameterSource.Sparkplug_x_B & !Hi_ParameterSource.Kafka & Hi_DriverInterfaceEnableDeviceRead.IsChecked")

        ' The simulation type defaults to Ramp. This property and the rate below show only for the
        ' Simulation source.
        AddEnum(Of SimulationTypes)("Hi_SimulationType", "Simulation Type", "Ramp will increment in value from 0 to 99." & vbCrLf & "Sine will change value from -1 to 1 based on the time each 60 seconds." & vbCrLf & "Random will result in a random number with a range of 0 to 99" & vbCrLf & "Toggle will transition between true and false", SimulationTypes.Ramp, "Visible,Hi_ParameterSource.Simulation")
        AddDouble("Hi_SimulationRate", "Simulation Rate", "The rate of value changing for Simulation data.", 1, "Visible,Hi_ParameterSource.Simulation", "Seconds")
        ' Gain (default 1) and Offset (default 0) are hidden for the Value and File sources and
        ' shown for every other source.
        AddDouble("Hi_Gain", "Gain -->", "The Gain is a multiplier to the raw incoming value except when the Data Source is Value:" & vbCrLf &
                  "Value = Raw Value * Gain + Offset" & vbCrLf &
                  "When writing to an item the calculation is reversed:" & vbCrLf &
                  "Output Value = (Value - Offset) / Gain", 1, "Visible,!Hi_ParameterSource.Value & !Hi_ParameterSource.File", "")
        AddDouble("Hi_Offset", "Offset", "The Offset is an addition to the raw incoming value except when the Data Source is Value:" & vbCrLf &
                  "Value = Raw Value * Gain + Offset" & vbCrLf &
                  "When writing to an item the calculation is reversed:" & vbCrLf &
                  "Output Value = (Value - Offset) / Gain", 0, "Visible,!Hi_ParameterSource.Value & !Hi_ParameterSource.File", "")
        ' The fixed High Limit defaults to 100 and shows only when the limit source is Value.
        ' Other sources supply the limit from their own settings.
        AddDouble("Hi_Value", "High Limit -->", "The High Limit when Data Source is set to Value.", 100, "Visible,Hi_ParameterSource.Value", "")
        ' Deadband and Out of Range have no visibility rule, so they are independent of the limit
        ' source.
        AddDouble("Hi_AlarmDeadband", "Deadband", "The amount that the value must be within the limit before the alarm condition is cleared", 0, "", "")
        ' The default is Double.MaxValue, and no finite Double is greater than it. By default, no
        ' value triggers the out-of-range case.
        AddDouble("Hi_OutOfRange", "Out of Range", "When the value goes above the Out of Range value the alarm limit is not evaluated and the alarm is disabled.", Double.MaxValue, "", "")
        ' Read Only is hidden for the sources whose help text already describes them as read only,
        ' such as Calculation, Tag and Time, and also for Sparkplug_x_B.
        AddBool("Hi_ReadOnlyValue", "Read Only", "When enabled the value of the parameter cannot be written to.", False, "Visible,!Hi_ParameterSource.Calculation & !Hi_ParameterSource.Tag & !Hi_ParameterSource.Time & !Hi_ParameterSource.System & !Hi_ParameterSource.Simulation & !Hi_ParameterSource.UDP_x_Client_x_Tag & !Hi_ParameterSource.Sparkplug_x_B")
        ' Each disable window has a checkbox whose start and end fields show only while it is
        ' checked. The date window uses two AddDate fields, and the daily window uses four integer
        ' fields for hour and minute.
        AddBool("Hi_DateRangeDisable", "Date Disable -->", "Disable the alarm between a Start date and End date.", False, "")
        AddDate("Hi_DateRangeDisableStart", "Start: -->", "", "Visible,Hi_DateRangeDisable.IsChecked")
        AddDate("Hi_DateRangeDisableEnd", "End:", "The alarm will be disabled between the 2 dates specified.", "Visible,Hi_DateRangeDisable.IsChecked")
        AddBool("Hi_DailyTimeRangeDisable", "Daily Disable -->", "Disable the alarm daily between the Start Hour and Minute and the End Hour and Minute.", False, "")
        AddInt("Hi_DailyTimeRangeDisableStartHour", "-->", "", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_DailyTimeRangeDisable.IsChecked", "")
        AddInt("Hi_DailyTimeRangeDisableStartMinute", ": -->", "", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_DailyTimeRangeDisable.IsChecked", "")
        AddInt("Hi_DailyTimeRangeDisableEndHour", "to -->", "", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_DailyTimeRangeDisable.IsChecked", "")
        AddInt("Hi_DailyTimeRangeDisableEndMinute", ":", "The alarm will be disabled between the 2 times specified in hours and minutes.", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_DailyTimeRangeDisable.IsChecked", "")
        ' Alarm Text is created with only a name, label, help and default, and has no visibility
        ' rule. It is the base text that the dynamic text types below change.
        AddStr("Hi_Desc", "Alarm Text", "Alarm text to use for Alarm Logging, Alarm Notfication, and .NET and Web Alarm interface." & vbCrLf & "The Alarm Text can be fixed or dynamic with the Dynamic Alarm Text attribute.", "")
        AddEnum(Of DynamicAlarmTextTypes)("Hi_SetAlarmTextType", "Alarm Text Type", "The Alarm Text of an alarm message can be dynamic based on other Tag values." & vbCrLf &
                "The following options can be used for changing the Alarm Text" & vbCrLf &
                "Static Alarm Text: No change to the alarm text is performed, the default Alarm Text is used." & vbCrLf &
                "Prepend Alarm Text: Adds the value of the dynamic alarm text tag ahead of the base Alarm Text." & vbCrLf &
                "Overwrite Alarm Text: Replaces the alarm text entirely with the value of the dynamic alarm text tag." & vbCrLf &
                "Append Alarm Text: Appends the value of the dynamic alarm text after the base Alarm Text." & vbCrLf &
                "Calculation: The alarm text is replaced with the result of a Calculation." & vbCrLf &
                "When the alarm occurs the current value of the alarm message is locked for that instance of the alarm so when it is acknowledged or it clears the message is the same for all states.", DynamicAlarmTextTypes.Static_x_Alarm_x_Text, "")
        ' The text tag shows for three of the tag-based text types. The Calculation type shows its
        ' own field on the next line instead, and the default static type shows neither.
        AddStr("Hi_SetAlarmTextTag", "Dynamic Text Tag", "Set the Tag that will contain the string value to update the alarm text.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_SetAlarmTextType.Preset_x_Alarm_x_Text | Hi_SetAlarmTextType.Overwrite_x_Alarm_x_Text | Hi_SetAlarmTextType.Append_x_Alarm_x_Text")
        AddStr("Hi_SetAlarmTextCalculation", "Calculation", "Edit the logic equation When the Dyanmic Alarm Text is set to Calculation.  See " & OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", ClassProperty.ePropInputType.Calculation, "Visible,Hi_SetAlarmTextType.Calculation")
        ' The group enum starts with Nothing as its default. Its help text says users can type a
        ' new group or pick an existing one.
        AddEnum("Hi_AlarmGroup", "Group -->", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. Simply enter the new alarm group or select from the existing list of groups.  OPC, System, and Tag Client are default alarm groups used to identify system and communication alarms.", Nothing, "")
        AddInt("Hi_AlarmPriority", "Priority", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. The valid range is from 0 to 2,147,483,647.", 0, ClassProperty.ePropInputType.NumberNotInt32, "", "")
        ' The delay is in Seconds with default 0. The chained Detail text adds a pointer to a
        ' global option about updating alarm status immediately.
        AddInt("Hi_AlarmDelayTime", "Time Delay", "The time delay in seconds that the alarm condition must remain active before the alarm is posted as an active alarm. The date and time when the alarm first became active is used as the alarm date and time, not the date and time it was posted as an active alarm.", 0, ClassProperty.ePropInputType.NumberNotInt32, "", "Seconds").
            Detail("If you would Like the AlarmStatus parameter To be set immediately and not wait for the Time Delay use Configure-Options to set Update Alarm Status Immediately without Alarm Time Delay.")
        AddBool("Hi_LogAsEvent", "Log As Event", "When the Value reaches the alarm limit the event will not be indicated and recorded as an alarm with acknowledge state, but instead as an event that just records the one instance of when it reaches the alarm limit.", False, "")
        AddInt("Hi_TimeStampOffsetHours", "Time Stamp Offset", "The amount of time to offset the alarm timestamp to match a particular time zone.  If you prefer to use Universal Time Code enable the property Use UTC Timestamp under Configure-Options-Time.", 0, ClassProperty.ePropInputType.NumberNotInt32, "", "Hours")
        AddStr("Hi_Units", "Units", "Engineering Units of the alarm limit and value.", "")
        AddStr("Hi_Document", "Document", "The document path that is included in an alarm message.", ClassProperty.ePropInputType.File, "")
        ' The help text includes OEM_Short_Product_Name twice, read when this line runs.
        AddBool("Hi_IsTrendPoint", "Trend Point", "Enable Trend Point to have the Parameter available for trending from " & OEM_Short_Product_Name & " Trend .NET and " & OEM_Short_Product_Name & " Web Trend.   You can data log a Parameter value without trending the point If desired.", False, "")
        ' High Range (100) and Low Range (0) serve two purposes: trend axis defaults, and bounds
        ' for writes when Limit Writes is checked.
        AddDouble("Hi_HighRange", "High Range -->", "The Default Y Axis Range High For a trend pen and the high limit when Limit Writes is enabled.", 100, "", "")
        AddDouble("Hi_LowRange", "Low Range", "The Default Y Axis Range Low For a trend pen and the low limit when Limit Writes is enabled.", 0, "", "")
        AddBool("Hi_LimitWrites", "Limit Writes within Range", "Limit writes from users and clients within the High Range and Low Range.", False, "")
        ' Source When Bad is hidden for Time, System and Simulation and defaults to Normal Bad
        ' Quality. Choosing another option reveals the properties that depend on it below.
        AddEnum(Of SourceWhenBadTypes)("Hi_SourceValuesOnBadQuality", "Source When Bad -->", "Allows the value and data quality to be overridden when the value quality is bad." & vbCrLf &
                "The following are the four (4) available options for Source When Bad:" & vbCrLf &
                "Normal Bad Quality: When the data source is bad quality the result is bad quality. With Calculations any one of the source tags in the calculation being bad quality will cause the result to be bad quality." & vbCrLf &
                "Set Sources To Default Value: When the data source quality is bad the source value is overridden to be what is set as Default Value with the data type of Default Value Type. With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set to the Default Value when its individual data quality is bad. This will result in the calculation performing the equation with the remaining actual values with tags with good quality and overriding the values for the tags that are bad quality." & vbCrLf &
                "Hold Sources To Last Good Value:  When the data sources quality changes to bad quality the last good value will be used as the data source.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be held with its last good value when its individual data quality is bad. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with each individual tags last good quality." & vbCrLf &
                "Set Sources To Tag Value: When the data sources quality is bad the value from another " & OEM_Product_Name & " Tag will be used.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set from the other Tag value. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with the assigned tag's value.", SourceWhenBadTypes.Normal_x_Bad_x_Quality, "Visible,!Hi_ParameterSource.Time & !Hi_ParameterSource.System & !Hi_ParameterSource.Simulation")
        ' This override shows only for the OPC source with a non-default Source When Bad setting,
        ' and defaults to True. The chained Detail text expands on the short help.
        AddBool("Hi_OverrideOPCQualityOnBadQuality", "Override OPC Quality When Bad", "Forces good OPC quality onto the OPC Systems.NET OPC Server output when Source When Bad is set to anything other than Normal Bad Quality and the Data Source is an OPC Item.", True, "Visible,Hi_ParameterSource.OPC & !Hi_SourceValuesOnBadQuality.Normal_x_Bad_x_Quality").
        Detail("Forces the OPC Quality that is passed onto the OPC Systems.NET OPC Server to good quality when the Data Source When Bad Quality is set to something other than the default of Normal Bad Quality and the Data Source is set to an OPC Item.")
        ' Default Value and Tag When Bad each show only for their own Source When Bad option, so
        ' at most one is visible at a time.
        AddDouble("Hi_DefaultValue", "Default Value", "The value to use when the Source When Bad is set to Set Sources to Default Value.  See Source When Bad for full description.", 0, "Visible,Hi_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Default_x_Value", "")
        AddStr("Hi_TagForSourceOnBadQuality", "Tag When Bad", "When Source When Bad is set to Set Sources To Tag Value this is the tag parameter to use for the value to set the source when the data quality is bad.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Tag_x_Value")
        ' All Time On and Counts settings below depend on this checkbox. The reset tag field also
        ' requires its own reset toggle to be checked.
        AddBool("Hi_TimeOnAndCountEnable", "Enable Time On and Counts", "When enabled it will keep track of how long the alarm is active and how many times it transitions from inactive to active state." & vbCrLf &
                "The Time On And Counts feature will keep track of the following" & vbCrLf &
                "How Long the alarm is active for the current instance." & vbCrLf &
                "How Long the alarm is active for the current day." & vbCrLf &
                "How Long the alarm is active for Period 1." & vbCrLf &
                "How Long the alarm is active for Period 2." & vbCrLf &
                "How Long the alarm is active for all of time." & vbCrLf &
                "How many times the alarm state has transitioned from inactive to active for the current day." & vbCrLf &
                "How many times the alarm state has transitioned from inactive to active for Period 1." & vbCrLf &
                "How many times the alarm state has transitioned from inactive to active for Period 2." & vbCrLf &
                "How many times the alarm state has transitioned from inactive to active For all of time.", False, "")
        AddInt("Hi_TimeOnAndCountCurrentDayResetHour", "Daily Reset -->", "", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_TimeOnAndCountEnable.IsChecked", "")
        AddInt("Hi_TimeOnAndCountCurrentDayResetMinute", ":", "The time of day that the Time On and Counts is reset for the time and counts for the Current Day.", 0, ClassProperty.ePropInputType.NumberNotInt32, "Visible,Hi_TimeOnAndCountEnable.IsChecked", "")
        ' Time On units default to Hours. Period 1 and Period 2 below are measured in Minutes and
        ' both default to 0.
        AddEnum(Of TimeOnTypes)("Hi_TimeOnUnits", "Time On Units", "The Time On values can be returned as Hours, Minutes, or Seconds", TimeOnTypes.Hours, "Visible,Hi_TimeOnAndCountEnable.IsChecked")
        AddDouble("Hi_TimeOnAndCountPeriod1Minutes", "Period 1 -->", "The total time in minutes to track for Period 1 of Time On and Counts.", 0, "Visible,Hi_TimeOnAndCountEnable.IsChecked", "Minutes")
        AddDouble("Hi_TimeOnAndCountPeriod2Minutes", "Period 2", "The total time in minutes to track for Period 2 of Time On and Counts.", 0, "Visible,Hi_TimeOnAndCountEnable.IsChecked", "Minutes")
        AddBool("Hi_ResetTimeOnAndCount", "Reset Time On and Counts Tag -->", "When enabled the Time On and Counts totals are reset when the Boolean Tag defined transitions from False to True.", False, "Visible,Hi_TimeOnAndCountEnable.IsChecked")
        AddStr("Hi_ResetTimeOnAndCountTag", "", "The Boolean Tag that will reset the Time On and Counts totals when its value transitions from False to True.", ClassProperty.ePropInputType.TagCommonProperty, "Visible,Hi_TimeOnAndCountEnable.IsChecked & Hi_ResetTimeOnAndCount.IsChecked")
        ' This closes the tab opened by BeginTab("TabHi", "High", ...), using the same "High"
        ' label.
        EndTab("High")
    End Sub

End Class
