' Builds the property definitions for a tag's digital alarm limit and registers them one after
' another between a BeginTab call and a matching EndTab call. Most entries come from the AddBool,
' AddStr, AddEnum, AddInt and AddDouble helpers, each given a Dig_-prefixed name, a label, help
' text, usually a default, and a visibility rule. A rule starts with "Visible," and continues with
' an expression over other Dig_ entries, using ! for not, & for and, | for or, and parentheses,
' and testing either an enum member or .IsChecked. Partway through, a locked loop reads the driver
' SDK's parallel lists and rewrites each driver-supplied binding into that same expression form
' before appending a ClassProperty to m_TagProps. The value chosen for Dig_ParameterSource decides
' which of the source-specific groups below are shown.
Imports System.IO
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Text.Json.Serialization

Imports BrateRa

Partial Public Class ClassOASProperties
''' <summary>
''' Each call adds a complete Digital tab, and the definitions are added in the order of the calls
''' below, so an entry's place in this method is its place in the sequence.
''' </summary>
Private Sub GetDefaultTagsDigAlarmConfig(ByVal versionNumber As Integer)

        ' Opens the tab that EndTab("Digital") closes at the end of this method, and every
        ' definition in between is added while it is open, so a new Dig_ entry for this tab must
        ' sit between those two calls.
        BeginTab("TabDig", "Digital", "appbar.Alarm.png", "")

        ' Shown only while Dig_AlarmEnableWithTag is unchecked, so the fixed enable switch and the
        ' tag-driven enable are never visible together.
        AddBool("Dig_AlarmEnable", "Enable Alarm -->", "Each Tag has a Digital Limit Parameter which acts as the Tag's Digital Alarm Limit for evaluating alarm conditions from the Value Parameter.  If the value of the Value Parameter exceeds the Digital Limit the Tag is considered to be in a Digital alarm condition.  A license of .NET Alarm or Web Alarm is required for this the alarm limit to execute.", False, "Visible,!Dig_AlarmEnableWithTag.IsChecked")
        ' Has no visibility rule of its own. Checking it hides Dig_AlarmEnable and shows the two
        ' entries below, which name the controlling tag and choose whether a False value enables
        ' the alarm.
        AddBool("Dig_AlarmEnableWithTag", "Enable with Tag -->", "When enabled a Boolean Tag defined controls if the alarm limit is enabled.", False, "")
        AddStr("Dig_AlarmEnableTag", "", "Tag that will control when the alarm limit is enabled.", ClassProperty.ePropInputType.Tag, "Visible,Dig_AlarmEnableWithTag.IsChecked")
        AddBool("Dig_AlarmEnableWithTagOnFalse", "Enable On False", "Alarm will be enabled when tag value is false instead of true.", False, "Visible,Dig_AlarmEnableWithTag.IsChecked")
        ' Has an empty visibility rule, so the latch option shows for every data source.
        AddBool("Dig_LatchEnable", "Enable Latch", "When Latch Enable is set to true each alarm instance will latch in the active state and will only return to normal when DigitalAlarmLatchReset is set to true after the alarm has returned to normal.", False, "")
        ' The selection here controls most of the rest of the tab. Later rules test
        ' Dig_ParameterSource against member tokens such as UDP_x_Client_x_Tag and OPC_x_UA, which
        ' correspond to "UDP Client Tag" and "OPC UA" in this help list, and driver properties
        ' added in the loop test it against driver names. The default is Value, so a new tag first
        ' shows the fixed-limit entries.
        AddEnum("Dig_ParameterSource", "Alarm Limit Source -->", "The source of where the value for the limit will come from. The Data Source can be set to one of the following types:" & vbCrLf &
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
               "Universal Driver Interfaces will also appear here in the Data Source property",
                    "Value", "")
        ' Takes Text input with Uncertain as its default and has no visibility rule, so the
        ' quality field shows whatever source is selected.
        AddStr("Dig_DataQuality", "Quality", "The data quality Of the alarm limit value." & vbCrLf &
               "This status only updates when you first select the Tag." & vbCrLf &
               "To refresh click on another Tag then back to this one.", "Uncertain", ClassProperty.ePropInputType.Text, "")

        ' The help text includes OASSystem.configFilesDir when this call runs, so it shows
        ' whatever that field holds when the tab is built. The entry is visible only for the File
        ' source and defaults to Text.
        AddEnum(Of DataSourcesFile)("Dig_ParameterSourceFile", "File Type", "Select the file type When the Data Source is set to File" & vbCrLf &
                                "FileBinary: Reads value from binary file with the file name of the full tag path And parameter name And extension .bin located in the directory " & OASSystem.configFilesDir & ". When value is written to Tag the file will be updated with New value." & vbCrLf &
                                "FileText: Reads value from text file with the file name of the full tag path And parameter name And extension .txt located in the directory " & OASSystem.configFilesDir & ". When value is written to Tag the file will be updated with New value." & vbCrLf &
                                "FileXML: Reads value from xml file With the file name Of the full tag path And parameter name And extension .xml located In the directory " & OASSystem.configFilesDir & ". When value is written To Tag the file will be updated With New value.",
                               DataSourcesFile.Text, "Visible,Dig_ParameterSource.File")

        ' Detail is chained onto the value that AddEnum returns, so it attaches the long per-type
        ' list to the entry just created. The short description stays in the help argument, and
        ' the default is Date_x_Time_x_String.
        AddEnum(Of DataSourcesTime)("Dig_ParameterSourceTime", "Time Type", "The date/time value to read when the Data Source is Time. All Time values are read-only.", DataSourcesTime.Date_x_Time_x_String, "Visible,Dig_ParameterSource.Time").Detail("Select the Date And time type When the Data Source is set to Time" & vbCrLf &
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

        ' Defaults to CPU_x_Percent, and the Drive selector that follows appears only when one of
        ' the disk counters is chosen.
        AddEnum(Of DataSourcesSystem)("Dig_ParameterSourceSystem", "System Counter", "Select which system performance counter feeds this parameter when the Data Source is set to System. All System counters are read only; disk counters require a Drive selection.", DataSourcesSystem.CPU_x_Percent, "Visible,Dig_ParameterSource.System")

        ' Shown only when the source is System and the counter is one of Disk_x_Free_x_Percent,
        ' Disk_x_Free_x_Bytes, Disk_x_Total_x_Bytes or Disk_x_Used_x_Percent. The parentheses
        ' group those four | alternatives so that the whole group is ANDed with the source test. A
        ' disk counter added to DataSourcesSystem must also be added to this list, or the drive
        ' stays hidden for it.
        AddEnum(Of ClassParameterSystemTag.SystemDriveTypes)("Dig_SystemDrive", "Drive", "Select the drive for the disk counter. Windows maps Drive C..Z to letters C:..Z:; Linux maps them in order to detected fixed mounts (see startup log).", ClassParameterSystemTag.SystemDriveTypes.DriveC, "Visible,Dig_ParameterSource.System & (Dig_ParameterSourceSystem.Disk_x_Free_x_Percent | Dig_ParameterSourceSystem.Disk_x_Free_x_Bytes | Dig_ParameterSourceSystem.Disk_x_Total_x_Bytes | Dig_ParameterSourceSystem.Disk_x_Used_x_Percent)")

        ' The label and help carry the same note. This is the only entry in the tab whose rule
        ' names Azure_x_IoT positively, and several driver-interface entries further down list it
        ' among their exclusions.
        AddStr("Dig_AzureLabel", "Azure IoT can only be set as a destination." & vbCrLf & "See: https://docs.example/getting-started/getting-started-azure-iot-data-hub/", "", "Azure IoT can only be set as a destination." & vbCrLf & "See: https://docs.example/getting-started/getting-started-azure-iot-data-hub/", ClassProperty.ePropInputType.Text, "Visible,Dig_ParameterSource.Azure_x_IoT")

        'UDI

        AddEnum("Dig_DriverInterface", "Select Driver Interface", "Select the defined Driver Interface For the Data Source selected.", Nothing, "Visible,!Dig_ParameterSource.Value & !Dig_ParameterSource.Calculation & !Dig_ParameterSource.Simulation & !Dig_ParameterSource.File & !Dig_ParameterSource.OPC & !Dig_ParameterSource.Tag & !Dig_ParameterSource.Time & !Dig_ParameterSource.System & !Dig_ParameterSource.UDP_x_Client_x_Tag")

        ' The Dig_DriverInterface enum just above passes Nothing as its default and is shown for
        ' every source not named in its exclusion list. The SDK lists below are read as parallel
        ' arrays, and holding the lock on m_AllDriversConfig keeps other code that locks the same
        ' object from changing them during the walk. Every list used must have at least as many
        ' entries as AllTagUDIDriverNamesList, because that list alone sets the loop bound.
        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig

            ' Each iteration creates one property. Entry udiCount of the names, descriptions,
            ' help, type, defaults, input-type, units and binding lists describes that property,
            ' and the same entry of AllTagUDIDriverNamesList gives the driver it belongs to. When
            ' the driver-name list is empty, the loop adds nothing.
            For udiCount = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList.Count - 1
                ' The binding arrives in the driver's own rule form, and the steps below rewrite
                ' it into a suffix that is appended after the Dig_ParameterSource test when the
                ' property is built.
                Dim tmpVisibleString As String = OASUDI.m_UDIDriverSDK.AllTagUDIPropertyBindingList(udiCount)

                ' When the binding is empty, the suffix stays empty and the property is shown
                ' whenever its driver is the selected source.
                If tmpVisibleString <> "" Then 'Need to verify the binding list and convert to OAS Style properties "Visible,DriverInterface.AB_PLC"

                    ' Removes the eight-character "Visible," prefix when it is present, leaving
                    ' only the expression. A binding without the prefix passes through unchanged.
                    If tmpVisibleString.StartsWith("Visible,") Then tmpVisibleString = tmpVisibleString.Remove(0, 8)

                    ' Every space in the expression becomes _+_ before the splits, so none of the
                    ' split pieces below contains a space.
                    tmpVisibleString = tmpVisibleString.Replace(" ", "_+_")

                    ' Alternatives are split on | first and each piece is split on & afterwards,
                    ' which gives & higher precedence than | in the rebuilt rule.
                    Dim tmpOrPropList() As String = tmpVisibleString.Split("|", StringSplitOptions.None)

                    ' The suffix starts with " & " so that the driver's whole condition is ANDed
                    ' with the source test. Example for driver X and binding
                    ' "Visible,Mode.TCP|Mode.Serial&Baud.High": the | split gives Mode.TCP and
                    ' Mode.Serial&Baud.High, and the loops build " & (Dig_X__Mode.TCP |
                    ' (Dig_X__Mode.Serial & Dig_X__Baud.High))".
                    tmpVisibleString = " & "
                    Dim orPropCount As Integer = 0
                    For Each orProp As String In tmpOrPropList
                        ' An outer parenthesis opens only when there are two or more alternatives,
                        ' and the check after the loop closes it with the same count. A single
                        ' alternative stays bare, so "Mode.TCP" alone yields " & Dig_X__Mode.TCP".
                        If orPropCount = 0 AndAlso tmpOrPropList.GetLength(0) > 1 Then tmpVisibleString &= "("
                        ' Puts the | separator before every alternative except the first.
                        If orPropCount > 0 Then tmpVisibleString &= " | "


                        ' Splits each alternative into its & terms, and a group of two or more
                        ' terms gets its own parentheses inside the outer pair.
                        Dim tmpAndPropList() As String = orProp.Split("&", StringSplitOptions.None)
                        Dim andProp As String
                        Dim andPropCount As Integer = 0
                        For Each andProp In tmpAndPropList
                            ' Opens the inner group only when the & split returned more than one
                            ' element, which matches the andPropCount > 1 test that closes it.
                            If andPropCount = 0 AndAlso tmpAndPropList.GetLength(0) > 1 Then tmpVisibleString &= "("
                            If andPropCount > 0 Then tmpVisibleString &= " & "

                            ' Each term gets Dig_, the driver name and a double underscore as a
                            ' prefix, and the term itself, including any dotted member or
                            ' .IsChecked part, is copied unchanged. A rule therefore refers to
                            ' another driver property as Dig_<driver>__<term>.
                            tmpVisibleString &= "Dig_" & OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(udiCount) & "__" & andProp

                            andPropCount += 1
                        Next
                        ' Closes the & group. The ( was added only when there were at least two
                        ' terms, and andPropCount ends at the term count, so the two always pair
                        ' up.
                        If andPropCount > 1 Then tmpVisibleString &= ")"
                        orPropCount += 1
                    Next
                    ' Closes the outer | group under the same rule, using the count of
                    ' alternatives.
                    If orPropCount > 1 Then tmpVisibleString &= ")"
                End If

                ' The final rule is "Visible,Dig_ParameterSource.<driver>" followed by the suffix,
                ' so a driver property is hidden whenever another source is selected, even if its
                ' own condition holds. The property name gets only the Dig_ prefix, so the
                ' rewritten references match it only if the SDK's property name already carries
                ' the <driver>__ form.
                Dim tmpClassProp As New BrateRa.ClassProperty("Dig_" & OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(udiCount), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDescList(udiCount), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyHelpList(udiCount), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyTypeList(udiCount), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(udiCount), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyInputTypeList(udiCount), "Visible,Dig_ParameterSource." & OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(udiCount) & tmpVisibleString, OASUDI.m_UDIDriverSDK.AllTagUDIPropertyUnitsList(udiCount))

                ' Appended directly to m_TagProps instead of through an Add helper. The
                ' constructor arguments come from the lists in the order name, description, help,
                ' type, default and input type, followed by the built rule and the units.
                m_TagProps.Add(tmpClassProp)
            Next
        End SyncLock


        ' Shown only for UDP_x_Client_x_Tag, where the selected Tag names the source of the value.
        AddStr("Dig_UDPClientItem", "Tag", "The Tag In the broadcasting service To receive the value When Using one way UDP Broadcast feature.", ClassProperty.ePropInputType.Tag, "Visible,Dig_ParameterSource.UDP_x_Client_x_Tag")

        ' The help text includes OEMSettings.OEM_Help_Web_Page when this call runs. The equation
        ' uses MultiLineString input and is shown only for the Calculation source.
        AddStr("Dig_Calculation", "Calculation", "Edit the logic equation When the Data Source is set to Calculation.  See " & OEMSettings.OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", ClassProperty.ePropInputType.MultiLineString, "Visible,Dig_ParameterSource.Calculation")

        ' Shown only for the Tag source and uses Tag input for picking a local or remote tag.
        AddStr("Dig_TagClientItem", "Tag", "Specify a local or remote Tag To receive the value from when the Data Source is set to Tag.", ClassProperty.ePropInputType.Tag, "Visible,Dig_ParameterSource.Tag")

        ' Uses the OPC input type and shares the OPC source test with the access path, enable and
        ' update-rate entries further down.
        AddStr("Dig_OPCItem", "OPC Item", "Set the OPC Item from a classic OPC DA Server.", ClassProperty.ePropInputType.OPC, "Visible,Dig_ParameterSource.OPC")

        ' Every entry in the Database group tests the Database source. Each of the three Tag
        ' selectors also needs its own Use... checkbox, so the table name, where string and
        ' order-by string can each be fixed or tag-driven independently.
        AddStr("Dig_TableName", "Table or View", "The Table Name or View to use when Data Source is set to Database.", "", "Visible,Dig_ParameterSource.Database")
        AddBool("Dig_UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.", False, "Visible,Dig_ParameterSource.Database")
        ' Requires both the Database source and a checked Dig_UseTagValueForTableName, and has an
        ' empty label like the other companion tag fields in this tab.
        AddStr("Dig_TagForTableName", "", "The Tag and parameter that will specify the name of the Table of View when Set Table Name with Tag is enabled.", ClassProperty.ePropInputType.Tag, "Visible,Dig_ParameterSource.Database & Dig_UseTagValueForTableName.IsChecked")
        AddStr("Dig_FieldName", "Field Name", "The column name to read the value from or write the value to.", "", "Visible,Dig_ParameterSource.Database")
        ' Defaults to DBFieldTypes.Double, which sets how the column value is typed when it is
        ' read or written.
        AddEnum(Of DBFieldTypes)("Dig_FieldDataType", "Field Data Type", "The data type of the field.", DBFieldTypes.Double, "Visible,Dig_ParameterSource.Database")
        AddStr("Dig_WhereString", "Where String", "The filter condition to specify which row to read and update.  When writing values all row matching where statement will be updated.", "", "Visible,Dig_ParameterSource.Database")
        AddBool("Dig_UseTagValueForWhereString", "Set Where String with Tag -->", "When enabled the Where String can be dynamically set with a Tag Parameter value.", False, "Visible,Dig_ParameterSource.Database")
        AddStr("Dig_TagForWhereString", "", "The Tag and parameter that will specify the Where String when Set Where String with Tag is enabled.", ClassProperty.ePropInputType.Tag, "Visible,Dig_ParameterSource.Database & Dig_UseTagValueForWhereString.IsChecked")
        ' The order-by string has its own checkbox and tag pair in the two entries that follow,
        ' following the same pattern as the table and where entries.
        AddStr("Dig_OrderByString", "Order By String", "The condition order the records to use top 1 when reading.", "", "Visible,Dig_ParameterSource.Database")
        AddBool("Dig_UseTagValueForOrderByString", "Set Order By String with Tag -->", "When enabled the Order By String can be dynamically set with a Tag Parameter value.", False, "Visible,Dig_ParameterSource.Database")
        AddStr("Dig_TagForOrderByString", "", "The Tag and parameter that will specify the Order By String when Set Order By String with Tag is enabled.", ClassProperty.ePropInputType.Tag, "Visible,Dig_ParameterSource.Database & Dig_UseTagValueForOrderByString.IsChecked")

        ' The Modbus group starts here, and every entry tests the Modbus source. The device
        ' address is added with AddInt16, the only Int16 entry in the tab, and defaults to 1.
        AddInt16("Dig_ModbusDeviceAddress", "Device Address", "Set the Modbus Device Address.", 1, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Modbus", "")
        ' Defaults to Holding_x_Register. The two packet-size limits further down each depend on
        ' which memory type is chosen.
        AddEnum(Of ModbusMemoryTypes)("Dig_ModbusMemoryType", "Memory Type -->", "Set the Modbus Memory Type", ModbusMemoryTypes.Holding_x_Register, "Visible,Dig_ParameterSource.Modbus")
        AddInt("Dig_ModbusAddress", "Address", "Modbus address of point.  Use Zero Based Addressing to offset the address by 1." & vbCrLf &
               "The Memory Type selected will automatically add the necessary base address.  For example to address 40,000 set the Memory Type to Holding Register and the Address as 1." & vbCrLf &
               "Extended Addressing is also supported", 1, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Modbus", "")
        ' Defaults to Int16. The bit position and string length entries below appear only for
        ' particular members of this type.
        AddEnum(Of ModbusDataTypes)("Dig_ModbusDataType", "Modbus Data Type", "How the raw Modbus register bytes are interpreted for this point - integer, floating point, boolean, or string.", ModbusDataTypes.Int16, "Visible,Dig_ParameterSource.Modbus")
        ' Shown only for the three integer-as-Boolean data types, and the parentheses keep those |
        ' alternatives inside the Modbus test.
        AddInt("Dig_ModbusBitPosition", "Bit Position -->", "Bit position within Integer.", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Modbus & (Dig_ModbusDataType.Int16_x_As_x_Boolean | Dig_ModbusDataType.Int32_x_As_x_Boolean | Dig_ModbusDataType.Int64_x_As_x_Boolean)", "")
        ' Shown only when the data type is StringType, with a default of 2 words.
        AddInt("Dig_ModbusNumberOfWordsForString", "Number Of Words", "The length Of the Modbus String When the Modbus Data Type is set to String.", 2, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Modbus & Dig_ModbusDataType.StringType", "")
        ' Defaults to True, unlike the other Modbus checkboxes, which default to False.
        AddBool("Dig_ModbusZeroBasedAddressing", "Zero Based Address -->", "When enabled subtracts 1 from address before communicating To device.", True, "Visible,Dig_ParameterSource.Modbus")
        AddBool("Dig_ModbusLittleEndian", "Little-Endian -->", "Reverse word order for 64 bit values.", False, "Visible,Dig_ParameterSource.Modbus")
        AddBool("Dig_ModbusWordSwap", "Word Swap -->", "Swaps Modbus words.", False, "Visible,Dig_ParameterSource.Modbus")
        AddBool("Dig_ModbusByteSwap", "Byte Swap", "Swaps Modbus bytes.", False, "Visible,Dig_ParameterSource.Modbus")
        ' The packet limits are split by memory type: the word limit (default 125) is for the two
        ' register types and the bit limit (default 2000) for the two status types. For any of
        ' those four memory types, exactly one limit is visible.
        AddInt("Dig_ModbusMaxWordsPerPacket", "Max Words per Packet", "The maximum number of words per packet.", 125, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Modbus & (Dig_ModbusMemoryType.Holding_x_Register | Dig_ModbusMemoryType.Input_x_Register)", "")
        AddInt("Dig_ModbusMaxBitsPerPacket", "Max Bits per Packet", "The maximum number of bits per packet.", 2000, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Modbus & (Dig_ModbusMemoryType.Coil_x_Status | Dig_ModbusMemoryType.Input_x_Status)", "")

        'AB

        AddStr("Dig_ABAddress", "Address", "The Allen Bradley variable address.", ClassProperty.ePropInputType.Allen_Bradley, "Visible,Dig_ParameterSource.AB_x_Logix | Dig_ParameterSource.AB_x_Smart | Dig_ParameterSource.AB_x_Classic")
        ' Defaults to AUTO. The data type shows for AB_x_Logix and AB_x_Smart, while AB_x_Classic
        ' shares the address entry above but has no type selector.
        AddEnum(Of ABLogixDataTypes)("Dig_ABLogixDataType", "AB Data Type", "Set the Data Type For AB Logix.  Use AUTO If you are uncertain Of your data type.", ABLogixDataTypes.AUTO, "Visible,Dig_ParameterSource.AB_x_Logix | Dig_ParameterSource.AB_x_Smart")

        'Siemens
        AddStr("Dig_SiemensAddress", "Address", "The Siemens variable address.  See " & OEMSettings.OEM_Help_Web_Page & "Data Sources-Siemens-Siemens Address Syntax For address syntax.", "Visible,Dig_ParameterSource.Siemens")
        ' Defaults to Int16. Choosing String shows the length entry next.
        AddEnum(Of SiemensDataTypes)("Dig_SiemensDataType", "Siemens Data Type -->", "Set the Data Type For Siemens.", SiemensDataTypes.Int16, "Visible,Dig_ParameterSource.Siemens")
        ' The string length defaults to 254 and is visible only when the data type is String. The
        ' Array Length entry that follows uses a plain | list covering the Siemens source and all
        ' three AB sources.
        AddInt("Dig_SiemensStringLength", "String Length -->", "The length Of the Siemens String When the Siemens Data Type is set to String.", 254, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Siemens & Dig_SiemensDataType.String", "")
        'Array Length
        AddInt("Dig_ArrayLength", "Array Length", "The length Of the Array.", 1, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Siemens | Dig_ParameterSource.AB_x_Logix | Dig_ParameterSource.AB_x_Smart | Dig_ParameterSource.AB_x_Classic", "")

        'CANBus
        AddEnum(Of CANBusBlockTypes)("Dig_CANBusBlockType", "Block Type -->", "Set the Block Type For CANBus.", CANBusBlockTypes.Binary, "Visible,Dig_ParameterSource.CANBus")
        ' Within the CANBus group, the block number defaults to 0 and the index to 1, and both
        ' show only for the CANBus source.
        AddInt("Dig_CANBusBlockNumber", "Block Number -->", "Set the CANBus Block Number.", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.CANBus", "")
        AddInt("Dig_CANBusIndex", "Index", "Set the CANBus Index.", 1, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.CANBus", "")

        'SNMP
        AddStr("Dig_SNMPOid", "OID", "Numeric object identifier to read, e.g. 1.3.6.1.2.1.1.3.0 (sysUpTime). Scalar objects end in .0; table cells end in the row index. MIB names are not supported.", "", ClassProperty.ePropInputType.SnmpOid, "Visible,Dig_ParameterSource.SNMP")
        ' The write type defaults to Auto and, like the OID entry above, is shown only for the
        ' SNMP source.
        AddEnum(Of SNMPValueTypes)("Dig_SNMPWriteType", "Write Type", "SNMP type used when this parameter is written. Auto uses the type the agent last returned for the OID, which is right for almost every writable object.", SNMPValueTypes.Auto, "Visible,Dig_ParameterSource.SNMP")

        'Kafka
        AddStr("Dig_KafkaTopic", "Topic", "The Kafka topic that supplies this parameter's value when the Data Source is Kafka.", "", "Visible,Dig_ParameterSource.Kafka")

        'SparkplugB
        AddStr("Dig_SpBClientGroupID", "Client Group ID", "Sparkplug B Client Group ID.", "", "Visible,Dig_ParameterSource.Sparkplug_x_B")
        ' Together with the group ID entry above, the edge node, device and metric IDs are plain
        ' strings that default to empty and share the Sparkplug_x_B test.
        AddStr("Dig_SpBClientEdgeNodeID", "Client Edge Node ID", "Sparkplug B Client Edge Node ID.", "", "Visible,Dig_ParameterSource.Sparkplug_x_B")
        AddStr("Dig_SpBClientDeviceID", "Client Device ID", "Sparkplug B Client Device ID.", "", "Visible,Dig_ParameterSource.Sparkplug_x_B")
        AddStr("Dig_SpBClientMetricName", "Client Metric Name", "Sparkplug B Client Metric Name.", "", "Visible,Dig_ParameterSource.Sparkplug_x_B")

        'MQTT
        AddStr("Dig_MQTTTopic", "Topic", "The MQTT topic this parameter subscribes to for its value when the Data Source is MQTT.", "", "Visible,Dig_ParameterSource.MQTT")
        ' Defaults to AtMostOnce and is visible only for the MQTT source.
        AddEnum(Of QosTypes)("Dig_MQTTQoS", "Quality Of Service", "MQTT Quality Of Service.", QosTypes.AtMostOnce, "Visible,Dig_ParameterSource.MQTT")
        ' The topic timeout is the one MQTT entry also shown for Sparkplug_x_B, through a plain |
        ' of the two source tests. It defaults to 0 seconds.
        AddInt("Dig_MQTTTopicTimeout", "Topic Timeout", "MQTT Topic Timeout.", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.MQTT | Dig_ParameterSource.Sparkplug_x_B", "Seconds")
        ' The timestamp and quality options for MQTT both default to False, and the
        ' AWS_x_IoT_x_Gateway group below repeats the same pair.
        AddBool("Dig_MQTTIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the MQTT data.", False, "Visible,Dig_ParameterSource.MQTT")
        AddBool("Dig_MQTTIncludeQuality", "Include Quality", "Include the quality In the MQTT data.", False, "Visible,Dig_ParameterSource.MQTT")

        'AWS IoT Gateway
        AddStr("Dig_AWSIoTGatewayTopic", "Topic", "AWS IoT Gateway Topic.", "", "Visible,Dig_ParameterSource.AWS_x_IoT_x_Gateway")
        ' The AWS_x_IoT_x_Gateway timeout also defaults to 0 seconds but, unlike the MQTT one, is
        ' shown only for its own source.
        AddInt("Dig_AWSIoTGatewayTopicTimeout", "Topic Timeout", "AWS IoT Gateway Topic Timeout.", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.AWS_x_IoT_x_Gateway", "Seconds")
        AddBool("Dig_AWSIoTGatewayIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the AWS IoT Gateway data.", False, "Visible,Dig_ParameterSource.AWS_x_IoT_x_Gateway")
        AddBool("Dig_AWSIoTGatewayIncludeQuality", "Include Quality", "Include the quality In the AWS IoT Gateway data.", False, "Visible,Dig_ParameterSource.AWS_x_IoT_x_Gateway")

        'OPC

        AddStr("Dig_OPCAccessPath", "Access Path", "Set the OPC Access Path from a classic OPC DA Server.  Most OPC Servers Do Not require an Access Path.  It is very rare that the OPC Server needs this Property.", "", "Visible,Dig_ParameterSource.OPC")

        ' Enable by Tag and Device Read are the two OPC checkboxes, and each has a companion tag
        ' entry with an empty label that appears only while the checkbox is checked.
        AddBool("Dig_OPCEnableComm", "Enable by Tag -->", "Enable Or Disable OPC Classic communications based On a Tag.  When the value Of the Tag defined is True the communications To the OPC Item is enabled, When False it is disabled.", False, "Visible,Dig_ParameterSource.OPC")

        AddStr("Dig_OPCEnableCommTag", "", "The Tag that will enable Or disable communications To the OPC Item When the Enable by Tag Property is enabled.", ClassProperty.ePropInputType.Tag, "Visible,Dig_ParameterSource.OPC & Dig_OPCEnableComm.IsChecked")

        AddBool("Dig_EnableDeviceRead", "Device Read -->", "When enabled the Tag defined For the Device Read will control communications To only read the OPC Item With a SyncRead When the tag transitions from False To True.  Normal asynchronous communications is disabled If this Property is enabled.", False, "Visible,Dig_ParameterSource.OPC")

        AddStr("Dig_DeviceReadTag", "", "The Tag that will cause a syncread To the OPC Item When the value transitions from False To True.", ClassProperty.ePropInputType.Tag, "Visible,Dig_ParameterSource.OPC & Dig_EnableDeviceRead.IsChecked") 'and DeviceRead Enabled

        ' Hidden while Dig_EnableDeviceRead is checked, so an OPC item driven by Device Read shows
        ' no update rate. The default is 1.0 seconds.
        AddDouble("Dig_OPCUpdateRate", "OPC Update Rate -->", "OPC Update Rate.  Each unique rate creates an individual Group In the Server for subscription.", 1.0, "Visible,Dig_ParameterSource.OPC & !Dig_EnableDeviceRead.IsChecked", "Seconds")

        'OPC UA
        AddEnum(Of OPCUAIDTypes)("Dig_OPCUAIdType", "IdType", "OPC UA Id Type.", OPCUAIDTypes.String, "Visible,Dig_ParameterSource.OPC_x_UA")
        ' Uses the OPCUANodeID input type. The id type before it defaults to String and the
        ' namespace after it to empty.
        AddStr("Dig_OPCUANodeID", "NodeId", "OPC UA NodeId.", ClassProperty.ePropInputType.OPCUANodeID, "Visible,Dig_ParameterSource.OPC_x_UA")
        AddStr("Dig_OPCUANamespace", "Namespace", "OPC UA Namespace.", "", "Visible,Dig_ParameterSource.OPC_x_UA")
        AddBool("Dig_OPCUARegisterNodeID", "Register NodeId", "Registers the NodeId with the server for optimized reading and writing with reduced packet size in OPC UA communications.", False, "Visible,Dig_ParameterSource.OPC_x_UA")
        ' The queue size is added with AddUInt32, the only unsigned entry in the tab, and defaults
        ' to 1.
        AddUInt32("Dig_OPCUAQueueSize", "Queue Size", "Queue Size for OPC UA Node.", 1, "Visible,Dig_ParameterSource.OPC_x_UA")
        AddBool("Dig_OPCUADiscardOldest", "Discard Oldest", "Discard Oldest for OPC UA Node.", True, "Visible,Dig_ParameterSource.OPC_x_UA")
        AddDouble("Dig_OPCUASamplingInterval", "Sampling Interval", "Sampling Interval for OPC UA Node.", -1, "Visible,Dig_ParameterSource.OPC_x_UA", "Seconds")
        ' Defaults to StatusValue and is shown only for the OPC_x_UA source.
        AddEnum(Of OPCUADataChangeTriggerTypes)("Dig_OPCUADataChangeTrigger", "Data Change Trigger", "Data Change Trigger type for OPC UA Node.", OPCUADataChangeTriggerTypes.StatusValue, "Visible,Dig_ParameterSource.OPC_x_UA")
        AddEnum(Of OPCUADeadbandTypes)("Dig_OPCUADeadbandType", "Deadband Type", "Deadband Type for OPC UA Node.", OPCUADeadbandTypes.None, "Visible,Dig_ParameterSource.OPC_x_UA")
        ' The deadband value is hidden while the deadband type is None, which is the default set
        ' just above it.
        AddDouble("Dig_OPCUADeadband", "Deadband", "Deadband for OPC UA Node.", 0, "Visible,Dig_ParameterSource.OPC_x_UA & !Dig_OPCUADeadbandType.None", "")

        ' The polling rate has the longest exclusion list in the tab: besides the non-driver
        ' sources it leaves out OPC_x_UA, CANBus, Azure_x_IoT, MQTT, Sparkplug_x_B and Kafka. It
        ' also hides when Dig_DriverInterfaceEnableDeviceRead is checked. Any other source that
        ' should not show a polling rate has to be added to this list.
        AddDouble("Dig_DriverInterfacePollingRate", "Polling Rate -->", "Polling rate for Driver Interface item.", 1.0, "Visible,!Dig_ParameterSource.Value & !Dig_ParameterSource.Calculation & !Dig_ParameterSource.Simulation & !Dig_ParameterSource.File & !Dig_ParameterSource.OPC & !Dig_ParameterSource.OPC_x_UA & !Dig_ParameterSource.Tag & !Dig_ParameterSource.Time & !Dig_ParameterSource.System & !Dig_ParameterSource.UDP_x_Client_x_Tag & !Dig_ParameterSource.CANBus & !Dig_ParameterSource.Azure_x_IoT & !Dig_ParameterSource.MQTT & !Dig_ParameterSource.Sparkplug_x_B & !Dig_ParameterSource.Kafka & !Dig_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")
        ' OPC_x_UA shows a publishing interval in place of the polling rate, under the same Device
        ' Read condition and with the same 1.0-second default.
        AddDouble("Dig_DriverInterfacePublishingInterval", "Publishing Interval -->", "Publishing interval for OPC UA item.", 1.0, "Visible,Dig_ParameterSource.OPC_x_UA & !Dig_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")

        ' Enable by Tag uses a shorter exclusion list than the polling rate, so it still shows for
        ' OPC_x_UA, MQTT, Sparkplug_x_B and Kafka.
        AddBool("Dig_DriverInterfaceEnableComm", "Enable by Tag -->", "Enable or Disable communications based on a Tag.  When the value of the Tag defined is true the communications to the Item is enabled, when false it is disabled.", False, "Visible,!Dig_ParameterSource.Value & !Dig_ParameterSource.Calculation & !Dig_ParameterSource.Simulation & !Dig_ParameterSource.File & !Dig_ParameterSource.OPC & !Dig_ParameterSource.Tag & !Dig_ParameterSource.Time & !Dig_ParameterSource.System & !Dig_ParameterSource.UDP_x_Client_x_Tag & !Dig_ParameterSource.Azure_x_IoT & !Dig_ParameterSource.CANBus")

        ' Repeats the Enable by Tag exclusions and adds the checkbox test, so the tag field
        ' appears only next to a checked box.
        AddStr("Dig_DriverInterfaceEnableCommTag", "", "The Tag that will enable or disable communications to the OPC Item when the Enable by Tag property is enabled.", ClassProperty.ePropInputType.Tag, "Visible,!Dig_ParameterSource.Value & !Dig_ParameterSource.Calculation & !Dig_ParameterSource.Simulation & !Dig_ParameterSource.File & !Dig_ParameterSource.OPC & !Dig_ParameterSource.Tag & !Dig_ParameterSource.Time & !Dig_ParameterSource.System & !Dig_ParameterSource.UDP_x_Client_x_Tag & !Dig_ParameterSource.CANBus & !Dig_ParameterSource.Azure_x_IoT & Dig_DriverInterfaceEnableComm.IsChecked")

        ' Unlike Enable by Tag, Device Read also excludes MQTT, Sparkplug_x_B and Kafka. Checking
        ' it hides both the polling rate and the publishing interval above.
        AddBool("Dig_DriverInterfaceEnableDeviceRead", "Device Read -->", "When enabled the Tag defined for the Device Read will control communications to only read the item with when the tag transitions from false to true.  Normal polling communications is disabled if this property is enabled.", False, "Visible,!Dig_ParameterSource.Value & !Dig_ParameterSource.Calculation & !Dig_ParameterSource.Simulation & !Dig_ParameterSource.File & !Dig_ParameterSource.OPC & !Dig_ParameterSource.Tag & !Dig_ParameterSource.Time & !Dig_ParameterSource.System & !Dig_ParameterSource.UDP_x_Client_x_Tag & !Dig_ParameterSource.CANBus & !Dig_ParameterSource.Azure_x_IoT & !Dig_ParameterSource.MQTT & !Dig_ParameterSource.Sparkplug_x_B & !Dig_ParameterSource.Kafka")

        ' Repeats the Device Read exclusions exactly and adds the IsChecked test. If the list
        ' above changes, this one has to change the same way, or the tag field can appear without
        ' its checkbox.
        AddStr("Dig_DriverInterfaceDeviceReadTag", "", "The Tag that will cause a read for the item when the value transitions from false to true if Device Read is enabled.", ClassProperty.ePropInputType.Tag, "Visible,!Dig_ParameterSource.Value & !Dig_ParameterSource.Calculation & !Dig_ParameterSource.Simulation & !Dig_ParameterSource.File & !Dig_ParameterSource.OPC & !Dig_ParameterSource.Tag & !Dig_ParameterSource.Time & !Dig_ParameterSource.System & !Dig_ParameterSource.UDP_x_Client_x_Tag & !Dig_ParameterSource.CANBus & !Dig_ParameterSource.Azure_x_IoT & !Dig_ParameterSource.MQTT & !Dig_ParameterSource.Sparkplug_x_B & !Dig_ParameterSource.Kafka & Dig_DriverInterfaceEnableDeviceRead.IsChecked")
        'UDI END

        AddEnum(Of SimulationTypes)("Dig_SimulationType", "Simulation Type", "Ramp will increment in value from 0 to 99." & vbCrLf & "Sine will change value from -1 to 1 based on the time each 60 seconds." & vbCrLf & "Random will result in a random number with a range of 0 to 99" & vbCrLf & "Toggle will transition between true and false", SimulationTypes.Ramp, "Visible,Dig_ParameterSource.Simulation")
        ' The simulation type and rate show only for the Simulation source, and the rate defaults
        ' to 1.0 seconds.
        AddDouble("Dig_SimulationRate", "Simulation Rate", "The rate of value changing for Simulation data.", 1.0, "Visible,Dig_ParameterSource.Simulation", "Seconds")

        ' The fixed digital limit used with the Value source defaults to True.
        AddBool("Dig_Value", "Digital Limit is True", "The Digital Limit when Data Source is set to Value." & vbCrLf & "When checked alarm occurs when value is True, when unchecked alarm occurs when value is False.", True, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_ParameterSource.Value")
        ' Read Only is hidden for the Calculation, Tag, Time, System, Simulation,
        ' UDP_x_Client_x_Tag and Sparkplug_x_B sources and shown for every other source.
        AddBool("Dig_ReadOnlyValue", "Read Only", "When enabled the value of the parameter cannot be written to.", False, "Visible,!Dig_ParameterSource.Calculation & !Dig_ParameterSource.Tag & !Dig_ParameterSource.Time & !Dig_ParameterSource.System & !Dig_ParameterSource.Simulation & !Dig_ParameterSource.UDP_x_Client_x_Tag & !Dig_ParameterSource.Sparkplug_x_B")

        ' Date Disable has no visibility rule, and its two date entries show only while it is
        ' checked.
        AddBool("Dig_DateRangeDisable", "Date Disable -->", "Disable the alarm between a Start date and End date.", False, "")
        AddDate("Dig_DateRangeDisableStart", "Start: -->", "", "Visible,Dig_DateRangeDisable.IsChecked")
        AddDate("Dig_DateRangeDisableEnd", "End:", "The alarm will be disabled between the 2 dates specified.", "Visible,Dig_DateRangeDisable.IsChecked")

        ' Daily Disable works the same way, with four integer entries for the start and end hours
        ' and minutes.
        AddBool("Dig_DailyTimeRangeDisable", "Daily Disable -->", "Disable the alarm daily between the Start Hour and Minute and the End Hour and Minute.", False, "")

        ' All four time parts default to 0, so a newly checked range runs from 00:00 to 00:00.
        ' This code applies no range limit to hours or minutes.
        AddInt("Dig_DailyTimeRangeDisableStartHour", "-->", "", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_DailyTimeRangeDisable.IsChecked", "")
        AddInt("Dig_DailyTimeRangeDisableStartMinute", ": -->", "", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_DailyTimeRangeDisable.IsChecked", "")
        AddInt("Dig_DailyTimeRangeDisableEndHour", "to -->", "", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_DailyTimeRangeDisable.IsChecked", "")
        AddInt("Dig_DailyTimeRangeDisableEndMinute", ":", "The alarm will be disabled between the 2 times specified in hours and minutes.", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_DailyTimeRangeDisable.IsChecked", "")

        ' The alarm text has no visibility argument and defaults to empty, so it shows for every
        ' source.
        AddStr("Dig_Desc", "Alarm Text", "Alarm text to use for Alarm Logging, Alarm Notfication, and .NET and Web Alarm interface." & vbCrLf & "The Alarm Text can be fixed or dynamic with the Dynamic Alarm Text attribute.", "")

        ' Defaults to Static_x_Alarm_x_Text, and with that default neither the dynamic text tag
        ' nor the calculation below is shown.
        AddEnum(Of DynamicAlarmTextTypes)("Dig_SetAlarmTextType", "Alarm Text Type", "The Alarm Text of an alarm message can be dynamic based on other Tag values." & vbCrLf & "The following options can be used for changing the Alarm Text" & vbCrLf & "Static Alarm Text: No change to the alarm text is performed, the default Alarm Text is used." & vbCrLf & "Prepend Alarm Text: Adds the value of the dynamic alarm text tag ahead of the base Alarm Text." & vbCrLf & "Overwrite Alarm Text: Replaces the alarm text entirely with the value of the dynamic alarm text tag." & vbCrLf & "Append Alarm Text: Appends the value of the dynamic alarm text after the base Alarm Text." & vbCrLf & "Calculation: The alarm text is replaced with the result of a Calculation." & vbCrLf & "When the alarm occurs the current value of the alarm message is locked for that instance of the alarm so when it is acknowledged or it clears the message is the same for all states.", DynamicAlarmTextTypes.Static_x_Alarm_x_Text, "")
        ' Shows the tag selector for the tag-based alarm text types. The Calculation type shows
        ' the next entry instead.
        AddStr("Dig_SetAlarmTextTag", "Dynamic Text Tag", "Set the Tag that will contain the string value to update the alarm text.", ClassProperty.ePropInputType.Tag, "Visible,Dig_SetAlarmTextType.Preset_x_Alarm_x_Text | Dig_SetAlarmTextType.Overwrite_x_Alarm_x_Text | Dig_SetAlarmTextType.Append_x_Alarm_x_Text")
        ' The help text includes OEMSettings.OEM_Help_Web_Page when this call runs, and the entry
        ' appears only when the text type is Calculation.
        AddStr("Dig_SetAlarmTextCalculation", "Calculation", "Edit the logic equation When the Dyanmic Alarm Text is set to Calculation.  See " & OEMSettings.OEM_Help_Web_Page & " Data Sources-Calculations For descriptions Of all functions.", ClassProperty.ePropInputType.MultiLineString, "Visible,Dig_SetAlarmTextType.Calculation")

        ' The active and cleared suffixes default to empty and have no visibility rule.
        AddStr("Dig_DigitalAlarmTextAppendTrue", "Text To Append When Active", "The text that is appended to the alarm text with when the alarm is active.", "")
        AddStr("Dig_DigitalAlarmTextAppendFalse", "Text To Append When Cleared", "The text that is appended to the alarm text with when the alarm clears.", "")

        ' Passes Nothing as the default, as Dig_DriverInterface does, and has an empty rule, so it
        ' always shows.
        AddEnum("Dig_AlarmGroup", "Group -->", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. Simply enter the new alarm group or select from the existing list of groups.  OPC, System, and Tag Client are default alarm groups used to identify system and communication alarms.", Nothing, "")
        ' The priority defaults to 0 and is always shown.
        AddInt("Dig_AlarmPriority", "Priority", "Used in Alarm Logging, Alarm Notification, and .Net and Web Alarm interfaces for filtering alarms based on group. The valid range is from 0 to 2,147,483,647.", 0, ClassProperty.ePropInputType.Int_Dec, "", "")
        ' The time delay defaults to 0 seconds, and Detail attaches further text to the entry that
        ' AddInt returns.
        AddInt("Dig_AlarmDelayTime", "Time Delay", "The time delay in seconds that the alarm condition must remain active before the alarm is posted as an active alarm. The date and time when the alarm first became active is used as the alarm date and time, not the date and time it was posted as an active alarm.", 0, ClassProperty.ePropInputType.Int_Dec, "", "Seconds").Detail("If you would Like the AlarmStatus parameter To be set immediately and not wait for the Time Delay use Configure-Options to set Update Alarm Status Immediately without Alarm Time Delay.")

        AddBool("Dig_LogAsEvent", "Log As Event", "When the Value reaches the alarm limit the event will not be indicated and recorded as an alarm with acknowledge state, but instead as an event that just records the one instance of when it reaches the alarm limit.", False, "")

        ' The timestamp offset is an integer count of hours and defaults to 0.
        AddInt("Dig_TimeStampOffsetHours", "Time Stamp Offset", "The amount of time to offset the alarm timestamp to match a particular time zone.  If you prefer to use Universal Time Code enable the property Use UTC Timestamp under Configure-Options-Time.", 0, ClassProperty.ePropInputType.Int_Dec, "", "Hours")

        AddStr("Dig_Units", "Units", "Engineering Units of the alarm limit and value.", "")

        AddStr("Dig_Document", "Document", "The document path that is included in an alarm message.", ClassProperty.ePropInputType.Document, "")

        ' Trend Point defaults to False. The high and low range entries after it have empty rules,
        ' so their defaults of 100.0 and 0.0 show even when trending is off.
        AddBool("Dig_IsTrendPoint", "Trend Point", "Enable Trend Point to have the Parameter available for trending from " & OEMSettings.OEM_Short_Product_Name & " Trend .NET and " & OEMSettings.OEM_Short_Product_Name & " Web Trend.   You can data log a Parameter value without trending the point If desired.", False, "")
        AddDouble("Dig_HighRange", "High Range -->", "The Default Y Axis Range High For a trend pen.", 100.0, "", "")
        AddDouble("Dig_LowRange", "Low Range", "The default Y Axis Range Low for a trend pen.", 0.0, "", "")
        ' Source When Bad is hidden for the Time, System and Simulation sources and defaults to
        ' Normal_x_Bad_x_Quality. Its three other options each show their matching entry below.
        AddEnum(Of SourceWhenBadTypes)("Dig_SourceValuesOnBadQuality", "Source When Bad -->", "Allows the value and data quality to be overridden when the value quality is bad." & vbCrLf &
                            "The following are the four (4) available options for Source When Bad:" & vbCrLf &
                            "Normal Bad Quality: When the data source is bad quality the result is bad quality. With Calculations any one of the source tags in the calculation being bad quality will cause the result to be bad quality." & vbCrLf &
                            "Set Sources To Default Value: When the data source quality is bad the source value is overridden to be what is set as Default Value with the data type of Default Value Type. With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set to the Default Value when its individual data quality is bad. This will result in the calculation performing the equation with the remaining actual values with tags with good quality and overriding the values for the tags that are bad quality." & vbCrLf &
                            "Hold Sources To Last Good Value:  When the data sources quality changes to bad quality the last good value will be used as the data source.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be held with its last good value when its individual data quality is bad. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with each individual tags last good quality." & vbCrLf &
                            "Set Sources To Tag Value: When the data sources quality is bad the value from another " & OEMSettings.OEM_Product_Name & " Tag will be used.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set from the other Tag value. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with the assigned tag's value.",
                            SourceWhenBadTypes.Normal_x_Bad_x_Quality, "Visible,!Dig_ParameterSource.Time & !Dig_ParameterSource.System & !Dig_ParameterSource.Simulation")
        ' Shown only for an OPC source with a Source When Bad other than Normal_x_Bad_x_Quality.
        ' It defaults to True and carries longer text through Detail.
        AddBool("Dig_OverrideOPCQualityOnBadQuality", "Override OPC Quality When Bad", "Forces good OPC quality onto the OPC Systems.NET OPC Server output when Source When Bad is set to anything other than Normal Bad Quality and the Data Source is an OPC Item.", True, "Visible,Dig_ParameterSource.OPC & !Dig_SourceValuesOnBadQuality.Normal_x_Bad_x_Quality").Detail("Forces the OPC Quality that is passed onto the OPC Systems.NET OPC Server to good quality when the Data Source When Bad Quality is set to something other than the default of Normal Bad Quality and the Data Source is set to an OPC Item.")
        ' The default value is a Boolean, False by default, and shows only for
        ' Set_x_Sources_x_To_x_Default_x_Value, while the tag entry after it shows only for
        ' Set_x_Sources_x_To_x_Tag_x_Value.
        AddBool("Dig_DefaultValue", "Default Value", "The value to use when the Source When Bad is set to Set Sources to Default Value.  See Source When Bad for full description.", False, "Visible,Dig_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Default_x_Value")
        AddStr("Dig_TagForSourceOnBadQuality", "Tag When Bad", "When Source When Bad is set to Set Sources To Tag Value this is the tag parameter to use for the value to set the source when the data quality is bad.", ClassProperty.ePropInputType.Tag, "Visible,Dig_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Tag_x_Value")
        ' Time On and Counts has an empty rule. Every entry from the daily reset down to the reset
        ' tag requires it to be checked.
        AddBool("Dig_TimeOnAndCountEnable", "Enable Time On and Counts", "When enabled it will keep track of how long the alarm is active and how many times it transitions from inactive to active state." & vbCrLf &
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
        ' The daily reset hour and minute both default to 0, so the current-day totals reset at
        ' 00:00 unless they are changed.
        AddInt("Dig_TimeOnAndCountCurrentDayResetHour", "Daily Reset -->", "", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_TimeOnAndCountEnable.IsChecked", "")
        AddInt("Dig_TimeOnAndCountCurrentDayResetMinute", ":", "The time of day that the Time On and Counts is reset for the time and counts for the Current Day", 0, ClassProperty.ePropInputType.Int_Dec, "Visible,Dig_TimeOnAndCountEnable.IsChecked", "")
        ' Defaults to Hours, and the two period lengths that follow are always given in minutes
        ' whatever unit is chosen here.
        AddEnum(Of TimeOnTypes)("Dig_TimeOnUnits", "Time On Units", "The Time On values can be returned as Hours, Minutes, or Seconds", TimeOnTypes.Hours, "Visible,Dig_TimeOnAndCountEnable.IsChecked")
        ' Both periods default to 0.0 minutes.
        AddDouble("Dig_TimeOnAndCountPeriod1Minutes", "Period 1 -->", "The total time in minutes to track for Period 1 of Time On and Counts.", 0.0, "Visible,Dig_TimeOnAndCountEnable.IsChecked", "Minutes")
        AddDouble("Dig_TimeOnAndCountPeriod2Minutes", "Period 2", "The total time in minutes to track for Period 2 of Time On and Counts.", 0.0, "Visible,Dig_TimeOnAndCountEnable.IsChecked", "Minutes")

        AddBool("Dig_ResetTimeOnAndCount", "Reset Time On and Counts Tag -->", "When enabled the Time On and Counts totals are reset when the Boolean Tag defined transitions from False to True.", False, "Visible,Dig_TimeOnAndCountEnable.IsChecked")
        ' Requires both Dig_TimeOnAndCountEnable and Dig_ResetTimeOnAndCount to be checked.
        AddStr("Dig_ResetTimeOnAndCountTag", "", "The Boolean Tag that will reset the Time On and Counts totals when its value transitions from False to True.", ClassProperty.ePropInputType.Tag, "Visible,Dig_TimeOnAndCountEnable.IsChecked & Dig_ResetTimeOnAndCount.IsChecked")

        ' Closes the tab that BeginTab opened at the top of the method. BeginTab is given the id
        ' TabDig while EndTab is given the display name Digital.
        EndTab("Digital")
    End Sub


End Class
