' Builds the Value tab of the tag property sheet by registering, in sequence between BeginTab and
' EndTab, the settings for a tag's value, most keyed with the prefix Value_. Each registration
' supplies a key, a label, help text, usually a default, and a visibility string. The visibility
' string begins with "Visible," and combines Key.Member or Key.IsChecked terms with &, |, ! and
' parentheses, so a field appears only for the Data Source, Data Type or checkbox states it names.
' Driver-interface properties come from parallel lists on OASUDI.m_UDIDriverSDK, read under a
' lock, and are appended straight to m_TagProps after their bindings are rewritten into the same
' syntax.
Imports System.ComponentModel
Imports ToolboxVB
Imports MTConnect


Partial Public Class ClassOASProperties

''' <summary>
''' Only two registrations branch on versionNumber: the Timestamp field for 5 and above, and the
''' JSON warning label for anything below 3. So version 2 gets the warning and no timestamp,
''' versions 3 and 4 get neither, and version 5 gets the timestamp and no warning. Visibility
''' strings are plain text that the compiler never checks, so renaming any key or enum member means
''' updating every string in this method that spells it.
''' </summary>
Private Sub GetDefaultTagsValueConfig(ByVal versionNumber As Integer)

        ' Every registration in this method happens between this call and EndTab("Value") at the
        ' bottom. A new value property must therefore be added above that closing call, or it
        ' falls outside the tab opened here.
        BeginTab("TabValue", "Value", "appbar.Tag.png", "")
        ' No visibility string is passed, so nothing here makes the current-value field depend on
        ' the Data Source or Data Type. It uses the ValueOnly input type instead of a plain
        ' editable string.
        AddStr("Value_ActualValue", "Value -->", "The current value of the Tag.", BrateRa.ClassProperty.ePropInputType.ValueOnly)
        ' The quality field starts as "Uncertain" and is registered with the ReadOnly input type.
        ' Like the field above, it has no visibility condition.
        AddStr("Value_DataQuality", "Quality", "The data quality of the value.", "Uncertain", BrateRa.ClassProperty.ePropInputType.ReadOnly)
        ' Only configurations with versionNumber 5 or higher get a Timestamp field, for example 5
        ' or 6. Lower versions skip this registration entirely, so later code cannot assume
        ' Value_Timestamp exists for every version.
        If versionNumber >= 5 Then
            AddStr("Value_Timestamp", "Timestamp", "The current timestamp of the Tag.", BrateRa.ClassProperty.ePropInputType.ValueOnly)
        End If
        ' The identifier field defaults to an empty string. It appears for exactly two sources,
        ' Value or Modbus, because the two terms are joined with | and nothing else is required.
        AddStr("Value_TagID", "TagID", "Unique identifier assigned to this tag, used by client interfaces and the REST API to reference the value.", "", "Visible,Value_ParameterSource.Value | Value_ParameterSource.Modbus")
        ' The fixed value is stored as the string "0", not as a number, and uses a Multiline
        ' editor. It appears only for the Value source, so it is hidden as soon as any other Data
        ' Source is picked.
        AddStr("Value_Value", "Enter Value", "Enter the desired value when the Data Source is set to Value.", "0", BrateRa.ClassProperty.ePropInputType.Multiline, "Visible,Value_ParameterSource.Value")
        ' The default is Double_x_Float. Many visibility strings below test Value_DataType members
        ' by name, for example the array members and String, so a member rename here must be
        ' carried into those strings too. Detail is chained onto the returned object to attach the
        ' long list of types.
        AddEnum(Of DataType)("Value_DataType", "Data Type", "The data type used to interpret and store this parameter's value.", DataType.Double_x_Float, "").Detail("The data type of a Parameter can be set To one of the following types. Double Float (64 bit) | Single Float (32 bit) | Signed Byte (8 bit) | Unsigned Byte (8 bit) | Short Integer (16 bit) | Unsigned Short Integer (16 bit) | Integer (32 bit) | Unsigned Integer (32 bit) | Long Integer (64 bit) | Unsigned Long Integer (64 bit) | Boolean | String | JSON | Array Double (64 bit) | Array Single (32 bit) | Array Integer (32 bit) | Array Byte (8 bit) | Array Boolean | Array String | Object Type (Any value, custom Object, array, Or Structure)")
        ' This checkbox shows only when the Data Type is String or JSON, because those are the two
        ' alternatives joined by | in its condition. It defaults to False.
        AddBool("Value_TrimAtFirstNull", "Trim String At First Null", "When enabled all characters after the first null character are removed from the string value.
A useful feature for null terminated strings.
Requires a new value update from the source to process.
All null characters are removed from the string value regardless of this setting.", False, "Visible,Value_DataType.String | Value_DataType.JSON")
        ' The condition needs a Boolean Data Type, a source outside the negated list, and the last
        ' group (!GPIO | PinMode.Output). That group hides the field for a GPIO source unless the
        ' pin is an output. Example: Boolean with GPIO and Input makes the group false, so the
        ' field is hidden. Boolean with GPIO and Output makes it true, so the field is shown.
        ' Boolean with Modbus passes the group through !GPIO.
        AddBool("Value_ResetValue", "Reset Value To False", "When enabled For a Boolean Tag a write Of False will be sent immediately When the value transitions from False To True.", False, "Visible,Value_DataType.Boolean & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.CANBus & !Value_ParameterSource.MTConnect & (!Value_ParameterSource.GPIO | Value_PinMode.Output)")
        ' The condition copies the one on Value_ResetValue and adds Value_ResetValue.IsChecked, so
        ' the delay appears only once the reset box is ticked. If a source is added to or removed
        ' from that exclusion list, change both strings together or the delay can show without its
        ' checkbox. The default is 0, with units in Seconds.
        AddDouble("Value_ResetTimeDelay", "Reset Time Delay", "The amount Of time To delay the Reset a Boolean value When Reset Value To False Is enabled.", 0, "Visible,Value_DataType.Boolean & Value_ResetValue.IsChecked & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.CANBus & !Value_ParameterSource.MTConnect & (!Value_ParameterSource.GPIO | Value_PinMode.Output)", "Seconds")
        ' This AddEnum call is the non-generic form and takes the default as the string "Value"
        ' rather than as an enum constant. Every Value_ParameterSource.X term in this method
        ' refers to the member names of this list. The driver-interface loop below builds such
        ' terms from driver names, so each driver name has to match a member here for its
        ' properties to appear.
        AddEnum("Value_ParameterSource", "Data Source -->", "The source Of where the value will come from. The Data Source can be Set To one Of the following types:
Value: Fixed value that can be set in configuration or from any client.
AB Classic: Communications to Allen Bradley MicroLogix, SLC 500, and PLC-5.
AB Logix: Communications to Allen Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800.
AB Smart: Communications to Allen Bradley ControlLogix, CompactLogix, GuardLogix, and Micro800 with self-adapting optimization for invalid addresses.
AWS IoT Gateway: Amazon Web Services IoT Gateway.
Azure IoT: Azure IoT Data Hub.
BACnet: BACnet/IP device object property, polled or by Change of Value.
Calculation: Math equation with multiple tag parameters as a data source. The result is read only and cannot be written to. View the following video to see how to define a Calculation.
CanBus: CanBus interface
Database: Read and update database individual column of record in table field name and where statement to specify which record.
File: A Binary, Text, or XML file.
GPIO: General Purpose Input Output for Raspberry Pi.
JSON: Tag values generate JSON key value pairs.
Kafka: Communications to Kafka clusters.
Modbus: Modbus master communications for Modbus TCP, Modbus RTU, and Modbus ASCII all supported on both Ethernet and Serial interfaces.
MQTT: Communications to MQTT brokers to send and receive data to MQTT devices and software.
MTConnect: Automated tag creation and live value update from MTConnect.
oBIX: Read and write points on oBIX servers such as Niagara stations, over REST or WebSocket.
OPC: Value from Classic DA 2.XX or 3.0 OPC Server.
OPC UA: OPC UA Server.
Siemens: Communications to Siemens S7-200, S7-300, S7-400, S7-1200, and S7-1500.
Simulation: Dynamic simulation of data.
SNMP: Poll and write network devices - switches, UPS and PDU cards, printers - over SNMP v1, v2c or v3.
Sparkplug B: Communications to Sparkplug B MQTT brokers to send and receive data to Sparkplug B devices and software.
Tag: Value is from another tag parameter from the same service or remote service. The result is read only and cannot be written to.
Time: Date and time from the CPU clock.
UDP Client Tag: Tag from a remote service with the UDP Broadcast feature enabled.
Universal Driver Interfaces will also appear here in the Data Source property", "Value")
        ' The OPC write button appears only for the OPC source with a non-array Data Type. Six
        ' negated array members plus the OPC term make up the whole condition.
        AddObject("Value_WriteOPCValue", "Write Value -->", "", False, BrateRa.ClassProperty.ePropInputType.Implicit_Write, "Visible,!Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & Value_ParameterSource.OPC")
        ' This general write button shares the non-array rule but negates OPC among many other
        ' sources, so OPC tags show only the button above. Example: Modbus with Integer shows this
        ' button. OPC with Integer hides it and shows Value_WriteOPCValue instead. GPIO follows
        ' the same !GPIO | PinMode.Output rule as the reset fields.
        AddObject("Value_WriteTagValue", "Write Value", "", False, BrateRa.ClassProperty.ePropInputType.Implicit_Write, "Visible,!Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.File & !Value_ParameterSource.OPC & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.CANBus & !Value_ParameterSource.MTConnect & (!Value_ParameterSource.GPIO | Value_PinMode.Output)")
        ' The help text is built by joining strings with OASSystem.configFilesDir, so the
        ' directory shown is whatever that value holds when this method runs. The field defaults
        ' to Text and appears only for the File source.
        AddEnum(Of DataSourcesFile)("Value_ParameterSourceFile", "File Type", "Select the file type When the Data Source is set to File
FileBinary: Reads value from binary file with the file name of the full tag path And parameter name And extension .bin located in the directory " & OASSystem.configFilesDir & ". When value is written to Tag the file will be updated with New value.
FileText: Reads value from text file with the file name of the full tag path And parameter name And extension .txt located in the directory " & OASSystem.configFilesDir & ". When value is written to Tag the file will be updated with New value.
FileXML: Reads value from xml file With the file name Of the full tag path And parameter name And extension .xml located In the directory " & OASSystem.configFilesDir & ". When value is written To Tag the file will be updated With New value.", DataSourcesFile.Text, "Visible,Value_ParameterSource.File")
        ' The default is Date_x_Time_x_String, and the field appears only for the Time source.
        ' Detail attaches the full member-by-member description separately from the short help
        ' string.
        AddEnum(Of DataSourcesTime)("Value_ParameterSourceTime", "Time Type", "The date/time value to read when the Data Source is Time. All Time values are read-only.", DataSourcesTime.Date_x_Time_x_String, "Visible,Value_ParameterSource.Time").Detail("Select the Date And time type When the Data Source is set to Time
Year: The current year as an Integer. Value is read only.
Month: The current month as an Integer. Value is read only.
Day: The current day as an Integer. Value is read only.
Hour: The current hour as an Integer. Value is read only.
Minute: The current minute as an Integer. Value is read only.
Second: The current second as an Integer. Value is read only.
Seconds Today: The total number of seconds elapsed in the current day as an Integer. Value is read only.
Weekday: The current weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday.
Weekday Name: The current weekday as a String. Value is read only.
Date Time String: The current date And time as a String. Value is read only.
UTC Year: The current Universal Time Code year as an Integer. Value is read only.
UTC Month: The current Universal Time Code month as an Integer. Value is read only.
UTC Day: The current Universal Time Code day as an Integer. Value is read only.
UTC Hour: The current Universal Time Code hour as an Integer. Value is read only.
UTC Minute: The current Universal Time Code minute as an Integer. Value is read only.
UTC Second: The current Universal Time Code second as an Integer. Value is read only.
UTC Seconds Today: The total number of seconds elapsed in the current Universal Time Code day as an Integer. Value is read only.
UTC Weekday: The current Universal Time Code weekday As an Integer. Value is read only.  0 = Sunday, 1 = Monday, 2 = Tuesday, 3 = Wednesday, 4 = Thursday, 5 = Friday, 6 = Saturday.
UTC Weekday Name: The current Universal Time Code weekday as a String. Value is read only.
UTC Date Time String: The current Universal Time Code Date And time As a String. Value is read only.")
        ' The counter selector appears only for the System source and defaults to CPU_x_Percent.
        ' Its Detail text records that the four disk counters need a drive, which the next
        ' registration provides.
        AddEnum(Of DataSourcesSystem)("Value_ParameterSourceSystem", "System Counter", "Select which system performance counter feeds this parameter when the Data Source is set to System. All System counters are read only.", DataSourcesSystem.CPU_x_Percent, "Visible,Value_ParameterSource.System").Detail("Singletons (CPU Percent, WorkingSet MB, PrivateBytes MB, ManagedHeap MB, Thread Count, Handle Count, GC Gen0/1/2, Uptime Seconds) are host and engine-process metrics. Disk Free Percent, Disk Free Bytes, Disk Total Bytes, and Disk Used Percent require a Drive selection.")
        ' The drive picker needs the System source and one of the four disk counters, grouped in
        ' parentheses so that & binds the source to the whole OR group. Example: System with
        ' Disk_x_Free_x_Percent shows it, while System with CPU_x_Percent hides it. The default is
        ' DriveC.
        AddEnum(Of ClassParameterSystemTag.SystemDriveTypes)("Value_SystemDrive", "Drive", "Select the drive for the disk counter.", ClassParameterSystemTag.SystemDriveTypes.DriveC, "Visible,Value_ParameterSource.System & (Value_ParameterSourceSystem.Disk_x_Free_x_Percent | Value_ParameterSourceSystem.Disk_x_Free_x_Bytes | Value_ParameterSourceSystem.Disk_x_Total_x_Bytes | Value_ParameterSourceSystem.Disk_x_Used_x_Percent)").Detail("Windows: Drive C..Z map to drive letters C:..Z: (a letter with no fixed drive reads Bad quality). Linux: Drive C..Z map in order to the detected fixed mount points; see the engine startup log for the order.")

        ' The Label input type makes this a read-only notice; the same text is passed as both
        ' label and help, with an empty string in between. It appears only when Azure_x_IoT is
        ' selected.
        AddStr("Value_AzureLabel", "Azure IoT can only be set as a destination.
See: https://docs.example/getting-started/getting-started-azure-iot-data-hub/", "", "Azure IoT can only be set as a destination.
See: https://docs.example/getting-started/getting-started-azure-iot-data-hub/", BrateRa.ClassProperty.ePropInputType.Label, "Visible,Value_ParameterSource.Azure_x_IoT")

        ' The default is Nothing, and the non-generic AddEnum gets no choice list in this call.
        ' The negated sources are the built-in ones that do not go through a driver interface, so
        ' the selector shows for everything else, including the driver-backed sources listed in
        ' Value_ParameterSource.
        AddEnum("Value_DriverInterface", "Select Driver Interface", "Select the defined Driver Interface for the Data Source selected.", Nothing, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.File & !Value_ParameterSource.OPC & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.GPIO")

        ' The SDK lists are read while holding the lock on m_AllDriversConfig. This keeps them
        ' consistent only against other code that locks the same object while changing them. Every
        ' list is indexed by the same i, so the lock is held across the whole loop rather than per
        ' read.
        SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig
            ' The bound comes from AllTagUDIDriverNamesList. The binding, name, description, help,
            ' type, default, input type and units lists are read at the same index, so each must
            ' hold at least as many entries, in the same order, or the index lookup fails. An
            ' empty driver list skips the loop and registers no driver properties.
            For i = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList.Count - 1
                ' Visibility is declared inside the loop with an initializer, so it starts from
                ' this entry's binding on each pass and never carries text over from the previous
                ' driver property.
                Dim Visibility As String = OASUDI.m_UDIDriverSDK.AllTagUDIPropertyBindingList(i)
                ' An empty binding skips the rewrite, leaving Visibility empty. The property then
                ' appears whenever the source equals its driver, with no further condition.
                If Visibility <> "" Then
                    ' The prefix "Visible," is exactly 8 characters, so Remove(0, 8) leaves just
                    ' the expression. A binding without that prefix is used as it is.
                    If Visibility.StartsWith("Visible,") Then Visibility = Visibility.Remove(0, 8)
                    ' Every space becomes "_+_" before the split, so no term passed on below
                    ' contains a literal space. For example "A B" becomes "A_+_B".
                    Visibility = Visibility.Replace(" ", "_+_")
                    ' Splitting on | first and then on & gives & a tighter binding than |, but
                    ' only one level deep. Any parentheses already in the binding are copied into
                    ' the terms as plain characters and are not treated as grouping.
                    Dim OrsOut() As String = Visibility.Split("|")
                    ' Restarting Visibility at " & " is what joins the rewritten driver condition
                    ' onto the Value_ParameterSource term added in the constructor call below.
                    Visibility = " & "
                    Dim OrsCnt As Integer = 0
                    For Each str As String In OrsOut
                        ' An opening parenthesis is written only when there is more than one
                        ' alternative. A single alternative such as "A&B" becomes just the AND
                        ' group, without an extra outer pair.
                        If OrsCnt = 0 AndAlso OrsOut.GetLength(0) > 1 Then Visibility &= "("
                        ' Each alternative after the first is preceded by " | ", so n alternatives
                        ' produce n-1 separators.
                        If OrsCnt > 0 Then Visibility &= " | "
                        ' Each alternative is split on &, and each piece becomes one prefixed
                        ' term.
                        Dim AndsOut() As String = str.Split("&")
                        Dim Ands As String
                        Dim AndsCnt As Integer = 0
                        For Each Ands In AndsOut
                            ' The AND group gets its own parentheses only when it holds two or
                            ' more terms, which keeps it grouped inside the surrounding OR.
                            If AndsCnt = 0 AndAlso AndsOut.GetLength(0) > 1 Then Visibility &= "("
                            If AndsCnt > 0 Then Visibility &= " & "
                            ' Each term is rewritten as "Value_" + driver name + "__" + term,
                            ' pointing it at the driver property with that prefixed name. Example
                            ' for driver Drv: the term "Mode.TCP" becomes "Value_Drv__Mode.TCP".
                            Visibility &= "Value_" & OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(i) & "__" & Ands
                            AndsCnt += 1
                        Next
                        ' This closes the AND group opened at the first term, and only when that
                        ' group actually has more than one member.
                        If AndsCnt > 1 Then Visibility &= ")"
                        OrsCnt += 1
                    Next
                    ' This closes the OR group, matching the condition that opened it. Trace for
                    ' driver Drv and binding "Visible,A&B|C": the result is " & ((Value_Drv__A &
                    ' Value_Drv__B) | Value_Drv__C)".
                    If OrsCnt > 1 Then Visibility &= ")"
                End If
                ' The property name gets the same "Value_" prefix as the rest of the tab. The
                ' stored input type is cast to ePropInputType. The visibility always starts with
                ' the driver's own source term. Trace for driver Drv with binding
                ' "Visible,M.X|M.Y": the result is "Visible,Value_ParameterSource.Drv &
                ' (Value_Drv__M.X | Value_Drv__M.Y)". An empty binding gives just
                ' "Visible,Value_ParameterSource.Drv".
                Dim prop As BrateRa.ClassProperty = New BrateRa.ClassProperty("Value_" & OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDescList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyHelpList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyTypeList(i), OASUDI.m_UDIDriverSDK.AllTagUDIPropertyDefaultValuesList(i), CType(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyInputTypeList(i), BrateRa.ClassProperty.ePropInputType), "Visible,Value_ParameterSource." & OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(i) & Visibility, OASUDI.m_UDIDriverSDK.AllTagUDIPropertyUnitsList(i))
                ' Driver properties go straight into m_TagProps instead of through the Add
                ' helpers. They therefore follow Value_DriverInterface and come before
                ' Value_UDPClientItem in the order of registration.
                m_TagProps.Add(prop)
            Next
        End SyncLock

        ' The Tag input type is used for the broadcasting tag reference. The field shows only for
        ' the UDP_x_Client_x_Tag source.
        AddStr("Value_UDPClientItem", "Tag", "The Tag in the broadcasting service to receive the value when using one way UDP Broadcast feature.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_ParameterSource.UDP_x_Client_x_Tag")
        ' The help text is joined with OEM_Help_Web_Page when this method runs. The CLC input type
        ' selects the equation editor, and the field shows only for the Calculation source.
        AddStr("Value_Calculation", "Calculation", "Edit the logic equation when the Data Source is set to Calculation.  See " & OEM_Help_Web_Page & " Data Sources-Calculations for descriptions of all functions.", BrateRa.ClassProperty.ePropInputType.CLC, "Visible,Value_ParameterSource.Calculation")
        ' This key has no Value_ prefix, and both its label and its help text are empty strings.
        ' It defaults to False.
        AddBool("StoredProcedureLogging", "", "", False, "Visible,Value_ParameterSource.JSON & Value_ParameterSource.Calculation")
        ' The structure editor shows for the JSON source only while Value_JSONStructureFromTag is
        ' unchecked. Example attaches a sample with a top-level linespeed and a motors array of
        ' two objects, each with id, current, rpm and temperature set to null.
        AddStr("Value_JSONStructure", "Structure", "The JSON structure source that will be updated by the Keys and Tags.", BrateRa.ClassProperty.ePropInputType.Multiline, "Visible,Value_ParameterSource.JSON & !Value_JSONStructureFromTag.IsChecked").Example("{
  ""linespeed"": null,
  ""motors"": [{
      ""id"": ""MTR01"",
      ""current"": null,
      ""rpm"": null,
      ""temperature"": null
    },
    {
      ""id"": ""MTR02"",
      ""current"": null,
      ""rpm"": null,
      ""temperature"": null
    }
  ]
}")
        ' This checkbox switches between the two ways of supplying the JSON structure. With a JSON
        ' source, unchecked shows the editor above and checked shows the tag field below, so
        ' exactly one of them is visible.
        AddBool("Value_JSONStructureFromTag", "Set Structure with Tag -->", "Obtain the JSON structure from a tag value.", False, "Visible,Value_ParameterSource.JSON")
        ' The label is empty, so this tag reference sits beside the checkbox above. Its condition
        ' is the exact opposite of the editor's IsChecked term.
        AddStr("Value_JSONStructureTag", "", "The tag variable that will set the JSON base structure.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_ParameterSource.JSON & Value_JSONStructureFromTag.IsChecked")
        ' Configurations below version 3 get a notice that the Keys and Tags list cannot be
        ' edited. Versions 3 and up never register this label.
        If versionNumber < 3 Then
            AddStr("Value_JSONVersionWarning", "Update Configure application to use JSON Data Source.
Keys and Tags cannot be edited with this version.", "", "Update Configure application to use JSON Data Source.
Keys and Tags cannot be edited with this version.", BrateRa.ClassProperty.ePropInputType.Label, "Visible,Value_ParameterSource.JSON")
        End If
        ' Keys are written in JSONPath against the structure defined above. With the sample
        ' structure, motors[0].current selects the first motor's current. motors[*].temperature
        ' selects both temperatures. motors[?(@.id=='MTR02')].rpm selects only the rpm of the
        ' second object, because its id is MTR02.
        AddObject("Value_KeysAndTags", "Keys and Tags", "The keys and tag names used to udpate the JSON structure.
Example Keys:
linespeed
motors[0].current
motors[*].temperature
motors[?(@.id=='MTR02')].rpm
Keys follow the JSONPath query syntax for locating nodes in the JSON structure.
See https://goessner.net/articles/JsonPath/
A useful JSONPath evaluation tool can be viewed at the following and used to test your query syntax.
https://jsonpath.com/", BrateRa.ClassProperty.ePropInputType.JSON, "Visible,Value_ParameterSource.JSON")

        ' The Tag input type is used for the source tag, which may be local or remote, and the
        ' field shows only for the Tag source.
        AddStr("Value_TagClientItem", "Tag", "Specify a local or remote Tag To receive the value from when the Data Source is set to Tag.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_ParameterSource.Tag")
        ' The OPCItem input type selects the item browser for classic OPC, and the field shows
        ' only for the OPC source.
        AddStr("Value_OPCItem", "OPC Item", "Set the OPC Item from a classic OPC DA Server.", BrateRa.ClassProperty.ePropInputType.OPCItem, "Visible,Value_ParameterSource.OPC")

        ' The default is DataItem. The thirteen MTConnect fields that follow, from Id through
        ' CoordinateSystem, all require both the MTConnect source and this DataItem member, which
        ' matches the count given in the help text.
        AddEnum(Of MTConnectDataTypes)("Value_MTConnectDataType", "Data Type", "The data type of a Parameter can be set to one of the following types.
DataItem: Adds 13 additional parameters.", MTConnectDataTypes.DataItem, "Visible,Value_ParameterSource.MTConnect")
        ' Id, like the other MTConnect text fields, starts empty. Uniqueness across the document
        ' is described in the help text, but nothing in this method checks it.
        AddStr("Value_MTConnect_Id", "Id", "The unique identifier for this DataItem. The id attribute MUST be unique across the entire document including the ids for components. An XML ID-type.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        AddStr("Value_MTConnect_Name", "Name", "The name of the DataItem. A name is provided as an additional human readable identifier for this DataItem in addition to the id. It is not required and will be implementation dependent. An NMTOKEN XML type.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        AddStr("Value_MTConnect_Type", "Type", "The type of data being measured. Examples of types are POSITION, VELOCITY, ANGLE, BLOCK, ROTARY_VELOCITY, etc.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        AddStr("Value_MTConnect_SubType", "SubType", "A sub-categorization of the data item type. For example, the subtypes of POSITION are ACTUAL and COMMANDED. Not all types have subtypes and this can be left off.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        AddStr("Value_MTConnect_Category", "Category", "This is how the meaning of the data item will be determined. The available options are SAMPLE, EVENT, or CONDITION.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        AddStr("Value_MTConnect_Statistic", "Statistic", "Data calculated specific to a DataItem. Examples of statistic are AVERAGE, MINIMUM, MAXIMUM, ROOT_MEAN_SQUARE, RANGE, MEDIAN, MODE, AND STANDARD_DEVIATION.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        ' Detail adds that an unspecified representation counts as VALUE. The field itself
        ' defaults to an empty string.
        AddStr("Value_MTConnect_Representation", "Representation", "Data consisting of multiple data points or samples or a file presented as a single DataItem.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem").Detail("Each representation will have a unique format defined for each representation. Examples of representation are VALUE, TIME_SERIES, MP3, WAV, etc. Initially, the representation for TIME_SERIES and VALUE are defined. If a representation is not specified, it MUST be determined to be VALUE.")
        AddStr("Value_MTConnect_NativeUnits", "Native Units", "The native units used by the Component. These units will be converted before they are delivered to the application.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        AddStr("Value_MTConnect_Units", "Units", "Units MUST be present for all samples. If the data represented by a DataItem is a numeric value, except for line number and count, the units MUST be specified.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        AddStr("Value_MTConnect_NativeScale", "Native Scale", "The multiplier for the native units. The received data MAY be divided by this value before conversion. If provided, the value MUST be numeric.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        ' The empty argument between the default 0 and the visibility string skips one optional
        ' parameter of AddInt. The same pattern appears in the other AddInt calls that take no
        ' units.
        AddInt("Value_MTConnect_SignificantDigits", "Significant Digits", "The number of significant digits in the reported value. This is used by applications to determine accuracy of values. This SHOULD be specified for all numeric values.", 0, , "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")
        ' The rate is in samples per second and defaults to 0. Worked example from the Detail: one
        ' sample every 10 seconds is 1 / 10 = 0.1.
        AddDouble("Value_MTConnect_SampleRate", "Sample Rate", "The rate at which successive samples of a DataItem are recorded, expressed in terms of samples per second.", 0, "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem").Detail("If the sample rate is smaller than one, the number can be represented as a floating point number. For example, a rate 1 per 10 seconds would be 0.1.")
        AddStr("Value_MTConnect_CoordinateSystem", "Coordinate System", "The coordinate system being used. The available values for coordinateSystem is WORK and MACHINE.", "", "Visible,Value_ParameterSource.MTConnect & Value_MTConnectDataType.DataItem")

        ' This is an unsigned integer with a default of 0, and the chained Range(0, 4194302) sets
        ' its bounds. No address field exists, because the Detail explains that the address comes
        ' from the device's I-Am reply.
        AddUInt("Value_BACnet_DeviceInstance", "Device Instance", "BACnet device instance number (0 to 4194302). The driver finds the device's IP address with WhoIs.", 0, "Visible,Value_ParameterSource.BACnet").Range(0, 4194302).Detail("No IP address is entered: the driver learns it from the device's I-Am. The browse button on Object Instance lists the devices that answer WhoIs and fills this field.")
        ' The default is AnalogInput. The Detail pairs object families with tag Data Types: analog
        ' with Double Float, binary with Boolean, multi-state with Integer.
        AddEnum(Of BACnetObjectTypes)("Value_BACnet_ObjectType", "Object Type", "BACnet object type of the property to read or write.", BACnetObjectTypes.AnalogInput, "Visible,Value_ParameterSource.BACnet").Detail("Picking an object with the Object Instance browse button sets this field. Analog objects suit a Double Float tag, binary objects a Boolean tag, multi-state objects an Integer tag.")
        ' The Browsing input type gives this field the browse button that can fill Device
        ' Instance, Object Type and Object Instance together. It uses the same 0 to 4194302 range
        ' as the device instance.
        AddUInt("Value_BACnet_ObjectInstance", "Object Instance", "Instance number of the object within the device (0 to 4194302). Browse discovers devices and lists their objects.", 0, BrateRa.ClassProperty.ePropInputType.Browsing, "Visible,Value_ParameterSource.BACnet").Range(0, 4194302).Detail("The browse button discovers the devices on the driver's network, lists a device's objects with their names, and fills Device Instance, Object Type and Object Instance in one pick. The driver must be enabled and running to browse.")
        ' The default is PresentValue. Choosing Custom reveals the raw number field below, because
        ' that field's condition includes Value_BACnet_Property.Custom.
        AddEnum(Of BACnetPropertyTypes)("Value_BACnet_Property", "Property", "Property of the object to read or write. Choose Custom to enter a raw property number.", BACnetPropertyTypes.PresentValue, "Visible,Value_ParameterSource.BACnet").Detail("Present Value is the live value. Text properties such as Object Name, Description and State Text need a String tag; a whole array such as Priority Array arrives as a JSON array in a String tag.")
        ' This field shows only for the BACnet source with Property set to Custom. Example "512"
        ' is attached as the first vendor-specific number given in the Detail.
        AddInt("Value_BACnet_PropertyNumber", "Property Number", "Raw BACnet property identifier used when Property is Custom.", 0, , "Visible,Value_ParameterSource.BACnet & Value_BACnet_Property.Custom").Detail("Use it for properties that are not in the Property list, including vendor-specific ones (512 and up); the device's PICS document lists the properties it supports.").Example("512")
        ' The default of -1 requests the whole property. Per the Detail, index 0 is the element
        ' count and elements start at 1, so the third element of an array is index 3.
        AddInt("Value_BACnet_ArrayIndex", "Array Index", "Element of an array property to read, or -1 for the whole property.", -1, , "Visible,Value_ParameterSource.BACnet").Detail("BACnet arrays start at 1; index 0 holds the number of elements. With -1 a whole array arrives as a JSON array, which needs a String tag.")
        ' The default is 16, bounded by Range(1, 16), with lower numbers winning. Worked example
        ' from the Detail: a write at 8 outranks a schedule at 16, since 8 < 16.
        AddInt("Value_BACnet_WritePriority", "Write Priority", "BACnet command priority 1 (highest) to 16 (lowest) used when writing to commandable objects.", 16, , "Visible,Value_ParameterSource.BACnet").Range(1, 16).Detail("A commandable object's Present Value follows the highest-priority slot of its Priority Array that holds a value, so a write at 8 overrides a schedule writing at 16. Properties that are not commandable ignore the priority.")
        ' The value is in seconds, with Range(0, 86400). 86400 is 24 × 60 × 60, so the longest
        ' release delay is one day. A value of 0 means the write is held until the next write.
        AddDouble("Value_BACnet_ReleaseAfter", "Release After", "Seconds after a Present Value write is accepted until the driver releases its Write Priority by writing Null. 0 holds the value until the next write.", 0, "Visible,Value_ParameterSource.BACnet", "Seconds").Range(0, 86400).Detail("Releasing the priority lets a lower priority, such as a schedule, or the object's Relinquish Default take over again. Each new write replaces the value and restarts the time. Only Present Value writes to commandable objects are released; other properties ignore it. Releases still pending are sent when the driver is reconfigured or shut down; if the engine stops without a shutdown, the value stays commanded.")
        ' Change of Value defaults to False. The Detail notes a fallback to polling at the Polling
        ' Rate when the device refuses the subscription.
        AddBool("Value_BACnet_UseCOV", "Use Change of Value", "Subscribe to the object for Change of Value notifications instead of polling. Effective only when the driver has Enable Change of Value on.", False, "Visible,Value_ParameterSource.BACnet").Detail("Notifications carry Present Value and Status Flags, so use it for those properties and poll the others. If the device rejects the subscription, the tag is polled at its Polling Rate instead.")

        ' The pin selector defaults to the GPIO5 member and shows only for the GPIO source.
        AddEnum(Of BCMPins)("Value_BCMPin", "BCM Pin", "GPIO Pin BCM number", BCMPins.GPIO5, "Visible,Value_ParameterSource.GPIO")
        ' The default is Input. The PinMode.Output term tested at the reset fields and the write
        ' button refers to this enum, so a GPIO tag only reaches those fields after Output is
        ' selected here.
        AddEnum(Of PinModes)("Value_PinMode", "Pin Mode", "Direction of data flow for the pin
Input: Read Only - Configures the GPIO pin in floating mode, with high impedance.
InputPullDown: Read Only - Configures the GPIO pin as high impedance with a pull-down resistor to ground.
InputPullUp: Read Only - Configures the GPIO pin as high impedance with a pull-up resistor to the voltage charge connection (VCC).
Output: Write Only - Configures the GPIO pin in strong drive mode, with low impedance.", PinModes.Input, "Visible,Value_ParameterSource.GPIO")
        ' This label repeats the output-only notice as both label and help. It appears only when
        ' GPIO and Output are selected together.
        AddStr("Value_PinModeOutput", "Output Pins are write only.  Current state cannot be read.", "", "Output Pins are write only.  Current state cannot be read.", BrateRa.ClassProperty.ePropInputType.Label, "Visible,Value_ParameterSource.GPIO & Value_PinMode.Output")

        ' The table field stays visible for every Database tag, even when a tag supplies the name,
        ' because only the tag reference below tests the checkbox.
        AddStr("Value_TableName", "Table or View", "The Table Name or View to use when Data Source is set to Database.", "", "Visible,Value_ParameterSource.Database")
        ' This checkbox is the first of three identical patterns (table, where, order by). In
        ' each, a checkbox reveals a Tag field, and the fixed string field stays in view.
        AddBool("Value_UseTagValueForTableName", "Set Table Name with Tag -->", "When enabled the table name can be dynamically set with a Tag Parameter value.", False, "Visible,Value_ParameterSource.Database")
        ' The label is empty so the reference lines up with its checkbox. The field needs both the
        ' Database source and the ticked box.
        AddStr("Value_TagForTableName", "", "The Tag and parameter that will specify the name of the Table of View when Set Table Name with Tag is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_ParameterSource.Database & Value_UseTagValueForTableName.IsChecked")
        AddStr("Value_FieldName", "Field Name", "The column name to read the value from or write the value to.", "", "Visible,Value_ParameterSource.Database")
        ' The default field type is Double, and the field shows only for the Database source.
        AddEnum(Of DBFieldTypes)("Value_FieldDataType", "Field Data Type", "The data type of the field.", DBFieldTypes.Double, "Visible,Value_ParameterSource.Database")
        ' The where string defaults to empty. The help text states that a write updates every row
        ' it matches, so its content decides how many rows are changed.
        AddStr("Value_WhereString", "Where String", "The filter condition to specify which row to read and update.  When writing values all row matching where statement will be updated.", "", "Visible,Value_ParameterSource.Database")
        AddBool("Value_UseTagValueForWhereString", "Set Where String with Tag -->", "When enabled the Where String can be dynamically set with a Tag Parameter value.", False, "Visible,Value_ParameterSource.Database")
        ' The tag reference for the where string follows the same pattern as the table-name pair
        ' above.
        AddStr("Value_TagForWhereString", "", "The Tag and parameter that will specify the Where String when Set Where String with Tag is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_ParameterSource.Database & Value_UseTagValueForWhereString.IsChecked")
        ' The help text says the order-by string decides which single record is read.
        AddStr("Value_OrderByString", "Order By String", "The condition order the records to use top 1 when reading.", "", "Visible,Value_ParameterSource.Database")
        AddBool("Value_UseTagValueForOrderByString", "Set Order By String with Tag -->", "When enabled the Order By String can be dynamically set with a Tag Parameter value.", False, "Visible,Value_ParameterSource.Database")
        ' The tag reference for the order-by string follows the same pattern as the table and
        ' where pairs.
        AddStr("Value_TagForOrderByString", "", "The Tag and parameter that will specify the Order By String when Set Order By String with Tag is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_ParameterSource.Database & Value_UseTagValueForOrderByString.IsChecked")

        ' AddInt16 makes this a 16-bit integer with a default device address of 1.
        AddInt16("Value_ModbusDeviceAddress", "Device Address", "Set the Modbus Device Address.", 1, , "Visible,Value_ParameterSource.Modbus")
        ' The default is Holding_x_Register. This choice decides which of the data type, bit
        ' position, words-per-packet and bits-per-packet fields below can appear.
        AddEnum(Of ModbusMemoryTypes)("Value_ModbusMemoryType", "Memory Type -->", "Set the Modbus Memory Type.", ModbusMemoryTypes.Holding_x_Register, "Visible,Value_ParameterSource.Modbus")
        ' The default is 1. According to the help text, the chosen memory type supplies the base,
        ' so with Holding Register an address of 10,000 reaches 50,000, and 65,535 reaches
        ' 465,535.
        AddInt("Value_ModbusAddress", "Address", "Modbus address of point.  Use Zero Based Addressing to offset the address by 1.
The Memory Type selected will automatically add the necessary base address.  For example to address 40,000 set the Memory Type to Holding Register and the Address as 1.
Extended Addressing is also supported.  Following are some examples:
To access 40,001 use address of 1
To access 49,999 use address of 9,999
To access 50,000 use address of 10,000
To access 410,001 use address of 10,001
To access 420,000 use address of 20,000
To access 430,000 use address of 30,000
To access 440,000 use address of 40,000
To access 450,000 use address of 50,000
To access 460,000 use address of 60,000
To access 465,535 use address of 65,535", 1, , "Visible,Value_ParameterSource.Modbus")
        ' The Modbus data type appears only for Holding_x_Register or Input_x_Register memory
        ' types. Coil and status types never show it, and the default is Int16.
        AddEnum(Of ModbusDataTypes)("Value_ModbusDataType", "Modbus Data Type", "How the raw Modbus register bytes are interpreted for this point - integer, floating point, boolean, or string.", ModbusDataTypes.Int16, "Visible,Value_ParameterSource.Modbus & (Value_ModbusMemoryType.Holding_x_Register | Value_ModbusMemoryType.Input_x_Register)")
        ' The bit field needs one of the three As_x_Boolean data types and a register memory type.
        ' The default is 0.
        AddInt("Value_ModbusBitPosition", "Bit Position -->", "Bit position within Integer.", 0, , "Visible,Value_ParameterSource.Modbus & (Value_ModbusDataType.Int16_x_As_x_Boolean | Value_ModbusDataType.Int32_x_As_x_Boolean | Value_ModbusDataType.Int64_x_As_x_Boolean) & (Value_ModbusMemoryType.Holding_x_Register | Value_ModbusMemoryType.Input_x_Register)")
        ' The string length is counted in words, with a default of 2. Its condition does not
        ' include the memory type, only the Modbus source and the String data type.
        AddInt("Value_ModbusNumberOfWordsForString", "Number Of Words", "The length Of the Modbus String When the Modbus Data Type is set to String.", 2, , "Visible,Value_ParameterSource.Modbus & Value_ModbusDataType.String")
        ' This defaults to True. The help text says 1 is subtracted from the address before it is
        ' sent, so an Address of 1 goes out as 0.
        AddBool("Value_ModbusZeroBasedAddressing", "Zero Based Address -->", "When enabled subtracts 1 from address before communicating To device.", True, "Visible,Value_ParameterSource.Modbus")
        ' The three ordering switches each default to False. Each depends only on the Modbus
        ' source, whatever Modbus data type is chosen.
        AddBool("Value_ModbusLittleEndian", "Little-Endian -->", "Reverse word order for 64 bit values.", False, "Visible,Value_ParameterSource.Modbus")
        AddBool("Value_ModbusWordSwap", "Word Swap -->", "Swaps Modbus words.", False, "Visible,Value_ParameterSource.Modbus")
        AddBool("Value_ModbusByteSwap", "Byte Swap", "Swaps Modbus bytes.", False, "Visible,Value_ParameterSource.Modbus")
        ' Words per packet, default 125, applies to register memory types. Bits per packet, on the
        ' next line with a default of 2000, applies to Coil_x_Status and Input_x_Status. So among
        ' these four memory types exactly one of the two packet limits is shown.
        AddInt("Value_ModbusMaxWordsPerPacket", "Max Words per Packet", "The maximum number of words per packet.", 125, , "Visible,Value_ParameterSource.Modbus & (Value_ModbusMemoryType.Holding_x_Register | Value_ModbusMemoryType.Input_x_Register)")
        AddInt("Value_ModbusMaxBitsPerPacket", "Max Bits per Packet", "The maximum number of bits per packet.", 2000, , "Visible,Value_ParameterSource.Modbus & (Value_ModbusMemoryType.Coil_x_Status | Value_ModbusMemoryType.Input_x_Status)")

        ' One address field is shared by all three families, AB_x_Logix, AB_x_Smart and
        ' AB_x_Classic. It uses the ABLogixTag input type.
        AddStr("Value_ABAddress", "Address", "The Allen Bradley variable address.", BrateRa.ClassProperty.ePropInputType.ABLogixTag, "Visible,Value_ParameterSource.AB_x_Logix | Value_ParameterSource.AB_x_Smart | Value_ParameterSource.AB_x_Classic")
        ' The type selector is offered to AB_x_Logix and AB_x_Smart but not to AB_x_Classic. The
        ' default is AUTO.
        AddEnum(Of ABLogixDataTypes)("Value_ABLogixDataType", "AB Data Type", "Set the Data Type For AB Logix.  Use AUTO If you are uncertain Of your data type.", ABLogixDataTypes.AUTO, "Visible,Value_ParameterSource.AB_x_Logix | Value_ParameterSource.AB_x_Smart")
        ' The help text is joined with OEM_Help_Web_Page when this method runs. The field shows
        ' only for the Siemens source.
        AddStr("Value_SiemensAddress", "Address", "The Siemens variable address.  See " & OEM_Help_Web_Page & " Data Sources-Siemens-Siemens Address Syntax For address syntax.", "Visible,Value_ParameterSource.Siemens")
        AddEnum(Of SiemensDataTypes)("Value_SiemensDataType", "Siemens Data Type -->", "Set the Data Type For Siemens.", SiemensDataTypes.Int16, "Visible,Value_ParameterSource.Siemens")
        ' The default length of 254 applies to both String and WString, which are grouped in
        ' parentheses so that both still need the Siemens source.
        AddInt("Value_SiemensStringLength", "String Length -->", "The length Of the Siemens String When the Siemens Data Type is set to String.", 254, , "Visible,Value_ParameterSource.Siemens & (Value_SiemensDataType.String | Value_SiemensDataType.WString)")
        ' The condition pairs the four PLC sources with the six array Data Types or Object.
        ' Example: Siemens with Array_x_Integer shows it, and Siemens with Integer hides it. The
        ' default is 1.
        AddInt("Value_ArrayLength", "Array Length", "The length Of the Array.", 1, , "Visible,(Value_ParameterSource.Siemens | Value_ParameterSource.AB_x_Logix | Value_ParameterSource.AB_x_Smart | Value_ParameterSource.AB_x_Classic) & (Value_DataType.Array_x_Double_x_Float | Value_DataType.Array_x_Single_x_Float | Value_DataType.Array_x_Integer | Value_DataType.Array_x_Byte | Value_DataType.Array_x_Boolean | Value_DataType.Array_x_String | Value_DataType.Object)")
        ' The three CANBus fields (block type Binary, block number 0, index 1) show only for the
        ' CANBus source.
        AddEnum(Of CANBusBlockTypes)("Value_CANBusBlockType", "Block Type -->", "Set the Block Type For CANBus.", CANBusBlockTypes.Binary, "Visible,Value_ParameterSource.CANBus")
        AddInt("Value_CANBusBlockNumber", "Block Number -->", "Set the CANBus Block Number.", 0, , "Visible,Value_ParameterSource.CANBus")
        AddInt("Value_CANBusIndex", "Index", "Set the CANBus Index.", 1, , "Visible,Value_ParameterSource.CANBus")

        ' The OID is entered as a numeric string and defaults to empty. The SNMPOid input type
        ' picks its editor.
        AddStr("Value_SNMPOid", "OID", "Numeric object identifier to read, e.g. 1.3.6.1.2.1.1.3.0 (sysUpTime). Scalar objects end in .0; table cells end in the row index. MIB names are not supported.", "", BrateRa.ClassProperty.ePropInputType.SNMPOid, "Visible,Value_ParameterSource.SNMP")
        ' The condition refers to Value_ReadOnlyValue, which is registered much further down. Once
        ' that box is ticked, the write type is hidden. The default is Auto.
        AddEnum(Of SNMPValueTypes)("Value_SNMPWriteType", "Write Type", "SNMP type used when this parameter is written. Auto uses the type the agent last returned for the OID, which is right for almost every writable object.", SNMPValueTypes.Auto, "Visible,Value_ParameterSource.SNMP & !Value_ReadOnlyValue.IsChecked")

        ' The href is relative to the Lobby, for example points/AHU1/SupplyTemp/. The OBIXServer
        ' input type picks its editor.
        AddStr("Value_oBIX_Href", "Href", "Href of the oBIX object to read, relative to the Lobby, for example points/AHU1/SupplyTemp/.", "", BrateRa.ClassProperty.ePropInputType.OBIXServer, "Visible,Value_ParameterSource.oBIX")
        ' The default is Value. The Detail lists the other fields, including AlarmRecord, which
        ' arrives as JSON.
        AddEnum(Of oBIXTagFields)("Value_oBIX_Field", "Field", "What the tag reads from the object.", oBIXTagFields.Value, "Visible,Value_ParameterSource.oBIX").Detail("Value: the object's value.
Status: the object's status, for example ok, overridden, alarm or fault.
AlarmRecord: the alarm record as JSON, for a tag with the JSON data type.
Display: the object's display text.
Units: the object's unit.")
        ' The value child defaults to the string "out" and is shown for every oBIX tag.
        AddStr("Value_oBIX_ValueChild", "Value Child", "Child that holds the value when the object is not itself a value, as on Niagara points.", "out", "Visible,Value_ParameterSource.oBIX")
        ' The default is Auto, and the selector is hidden for read-only tags. Choosing Operation
        ' reveals the two fields below.
        AddEnum(Of oBIXWriteMethods)("Value_oBIX_WriteMethod", "Write Method", "How a write reaches the object.", oBIXWriteMethods.Auto, "Visible,Value_ParameterSource.oBIX & !Value_ReadOnlyValue.IsChecked").Detail("Auto: writePoint when the object is a WritablePoint, otherwise a PUT of the value when it is writable.
WritePoint: the object's writePoint operation.
PutValue: a PUT of the value.
Operation: the operation named in Write Operation.")
        ' The operation name defaults to "set". It needs the oBIX source, a writable tag and the
        ' Operation member all at once.
        AddStr("Value_oBIX_WriteOperation", "Write Operation", "Operation a write invokes, for example set, override or emergencyOverride.", "set", "Visible,Value_ParameterSource.oBIX & !Value_ReadOnlyValue.IsChecked & Value_oBIX_WriteMethod.Operation")
        ' The value is in seconds, default 0. Per the Detail, 0 sends no duration. It shares the
        ' exact condition of the operation name above.
        AddInt("Value_oBIX_OverrideDuration", "Override Duration", "How long an override written by the operation lasts.", 0, "Visible,Value_ParameterSource.oBIX & !Value_ReadOnlyValue.IsChecked & Value_oBIX_WriteMethod.Operation", "Seconds").Detail("Sent only when the operation takes a duration, as Niagara's override does. 0 sends no duration.")


        ' The Kafka topic starts empty and is the only Kafka-specific field in this tab.
        AddStr("Value_KafkaTopic", "Topic", "The Kafka topic that supplies this parameter's value when the Data Source is Kafka.", "", "Visible,Value_ParameterSource.Kafka")

        ' The four client IDs show only for Sparkplug_x_B. They differ from the Host IDs near the
        ' end of the tab, which have no visibility condition at all.
        AddStr("Value_SpBClientGroupID", "Client Group ID", "Sparkplug B Client Group ID.", "", "Visible,Value_ParameterSource.Sparkplug_x_B")
        AddStr("Value_SpBClientEdgeNodeID", "Client Edge Node ID", "Sparkplug B Client Edge Node ID.", "", "Visible,Value_ParameterSource.Sparkplug_x_B")
        AddStr("Value_SpBClientDeviceID", "Client Device ID", "Sparkplug B Client Device ID.", "", "Visible,Value_ParameterSource.Sparkplug_x_B")
        AddStr("Value_SpBClientMetricName", "Client Metric Name", "Sparkplug B Client Metric Name.", "", "Visible,Value_ParameterSource.Sparkplug_x_B")

        ' The topic starts empty and is shown only for the MQTT source.
        AddStr("Value_MQTTTopic", "Topic", "The MQTT topic this parameter subscribes to for its value when the Data Source is MQTT.", "", "Visible,Value_ParameterSource.MQTT")
        ' Quality of service defaults to AtMostOnce.
        AddEnum(Of QosTypes)("Value_MQTTQoS", "Quality Of Service", "MQTT Quality Of Service.", QosTypes.AtMostOnce, "Visible,Value_ParameterSource.MQTT")
        ' The timeout is in seconds, default 0. The help text says 0 turns the timeout off, so a
        ' positive value such as 30 marks the value bad after 30 seconds without an update.
        AddInt("Value_MQTTTopicTimeout", "Topic Timeout", "MQTT Topic Timeout.  If an update is not received from the MQTT broker in the specified time the tag value is set to bad data quality.
A value is 0 disables the timeout feature.", 0, "Visible,Value_ParameterSource.MQTT", "Seconds")
        ' The timestamp and quality flags default to False and are shown only for MQTT.
        AddBool("Value_MQTTIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the MQTT data.", False, "Visible,Value_ParameterSource.MQTT")
        AddBool("Value_MQTTIncludeQuality", "Include Quality", "Include the quality In the MQTT data.", False, "Visible,Value_ParameterSource.MQTT")

        ' The AWS_x_IoT_x_Gateway fields follow the MQTT layout: topic, a timeout in seconds
        ' defaulting to 0, and two include flags defaulting to False.
        AddStr("Value_AWSIoTGatewayTopic", "Topic", "AWS IoT Gateway Topic.", "", "Visible,Value_ParameterSource.AWS_x_IoT_x_Gateway")
        AddInt("Value_AWSIoTGatewayTopicTimeout", "Topic Timeout", "AWS IoT Gateway Topic Timeout.", 0, "Visible,Value_ParameterSource.AWS_x_IoT_x_Gateway", "Seconds")
        AddBool("Value_AWSIoTGatewayIncludeTimeStamp", "Include Timestamp ", "Include the timestamp In the AWS IoT Gateway data.", False, "Visible,Value_ParameterSource.AWS_x_IoT_x_Gateway")
        AddBool("Value_AWSIoTGatewayIncludeQuality", "Include Quality", "Include the quality In the AWS IoT Gateway data.", False, "Visible,Value_ParameterSource.AWS_x_IoT_x_Gateway")

        ' The access path starts empty and shows for every OPC tag, even though the help text says
        ' it is rarely needed.
        AddStr("Value_OPCAccessPath", "Access Path", "Set the OPC Access Path from a classic OPC DA Server.  Most OPC Servers Do Not require an Access Path.  It is very rare that the OPC Server needs this Property.", "", "Visible,Value_ParameterSource.OPC")
        ' With the checkbox defaulting to False, the tag reference below stays hidden until it is
        ' ticked.
        AddBool("Value_OPCEnableComm", "Enable by Tag -->", "Enable Or Disable OPC Classic communications based On a Tag.  When the value Of the Tag defined is True the communications To the OPC Item is enabled, When False it is disabled.", False, "Visible,Value_ParameterSource.OPC")
        AddStr("Value_OPCEnableCommTag", "", "The Tag that will enable Or disable communications To the OPC Item When the Enable by Tag Property is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_ParameterSource.OPC & Value_OPCEnableComm.IsChecked")
        ' When ticked, Device Read hides the OPC Update Rate, because that field's condition
        ' negates Value_EnableDeviceRead.IsChecked.
        AddBool("Value_EnableDeviceRead", "Device Read -->", "When enabled the Tag defined For the Device Read will control communications To only read the OPC Item With a SyncRead When the tag transitions from False To True.  Normal asynchronous communications is disabled If this Property is enabled.", False, "Visible,Value_ParameterSource.OPC")
        AddStr("Value_DeviceReadTag", "", "The Tag that will cause a syncread To the OPC Item When the value transitions from False To True.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_ParameterSource.OPC & Value_EnableDeviceRead.IsChecked")
        ' The rate is in seconds with a default of 1. According to the help text, every distinct
        ' rate makes its own server group, so tags at 1 and 2 seconds end up in two groups.
        AddDouble("Value_OPCUpdateRate", "OPC Update Rate -->", "OPC Update Rate.  Each unique rate creates an individual Group In the Server For subscription.", 1, "Visible,Value_ParameterSource.OPC & !Value_EnableDeviceRead.IsChecked", "Seconds")
        ' Keep on scan defaults to True for OPC. The driver-interface version further down also
        ' defaults to True.
        AddBool("Value_KeepOPCItemOnScan", "Keep OPC Item On Scan", "With this Option selected the communications To the OPC Item will always be enabled unless the Device Read Option is selected.
When this option is disabled communications to the OPC Item will be enabled only when one or more clients are requesting the value from the Tag, if the point is trended, enabled for alarm monitoring with any one of the alarm limits enabled, or set as a Target output to another OPC Item or tag, this OPC Item will always be on scan regardless if there is a requesting client.
Note: Not recommended for OPC Items from RS-Linx OPC Server as it does not handle dynamic adding and removing items well.", True, "Visible,Value_ParameterSource.OPC")

        ' The OPC UA addressing fields are the IdType (default String), the NodeId with its own
        ' input type, and an empty Namespace. All three appear only for OPC_x_UA.
        AddEnum(Of OPCUAIDTypes)("Value_OPCUAIdType", "IdType", "OPC UA Id Type.", OPCUAIDTypes.String, "Visible,Value_ParameterSource.OPC_x_UA")
        AddStr("Value_OPCUANodeID", "NodeId", "OPC UA NodeId.", BrateRa.ClassProperty.ePropInputType.NodeId, "Visible,Value_ParameterSource.OPC_x_UA")
        AddStr("Value_OPCUANamespace", "Namespace", "OPC UA Namespace.", "", "Visible,Value_ParameterSource.OPC_x_UA")

        ' Registering the NodeId defaults to False.
        AddBool("Value_OPCUARegisterNodeID", "Register NodeId", "Registers the NodeId with the server for optimized reading and writing with reduced packet size in OPC UA communications.", False, "Visible,Value_ParameterSource.OPC_x_UA")
        ' The default is JSON, meaning structures are turned into JSON on receipt and rebuilt from
        ' JSON on write. None returns the raw byte array.
        AddEnum(Of OPCUAStructureConversionTypes)("Value_OPCUAStructureConversion", "Structure Conversion", "Conversion type when value is a structure.
JSON: Will convert the structure to JSON when value is received and rebuild structure from JSON structure on a write to the NodeId.
None: Byte array will be returned from structure value.", OPCUAStructureConversionTypes.JSON, "Visible,Value_ParameterSource.OPC_x_UA")
        ' Queue size uses AddUInt32 with a default of 1, and Discard Oldest on the next line
        ' defaults to True.
        AddUInt32("Value_OPCUAQueueSize", "Queue Size", "Queue Size for OPC UA Node.", 1, "Visible,Value_ParameterSource.OPC_x_UA")
        AddBool("Value_OPCUADiscardOldest", "Discard Oldest", "Discard Oldest for OPC UA Node.", True, "Visible,Value_ParameterSource.OPC_x_UA")
        ' The sampling interval is in seconds and defaults to -1, an out-of-band value chosen
        ' rather than 0.
        AddDouble("Value_OPCUASamplingInterval", "Sampling Interval", "Sampling Interval for OPC UA Node.", -1, "Visible,Value_ParameterSource.OPC_x_UA", "Seconds")
        ' The data change trigger defaults to StatusValue.
        AddEnum(Of OPCUADataChangeTriggerTypes)("Value_OPCUADataChangeTrigger", "Data Change Trigger", "Data Change Trigger type for OPC UA Node.", OPCUADataChangeTriggerTypes.StatusValue, "Visible,Value_ParameterSource.OPC_x_UA")
        ' The deadband type defaults to None, which keeps the deadband value below hidden.
        AddEnum(Of OPCUADeadbandTypes)("Value_OPCUADeadbandType", "Deadband Type", "Deadband Type for OPC UA Node.", OPCUADeadbandTypes.None, "Visible,Value_ParameterSource.OPC_x_UA")
        ' The deadband value shows only when the type is anything other than None, so the default
        ' combination never displays it.
        AddDouble("Value_OPCUADeadband", "Deadband", "Deadband for OPC UA Node.", 0, "Visible,Value_ParameterSource.OPC_x_UA & !Value_OPCUADeadbandType.None")

        ' This is the only field whose visibility comes from the SDK,
        ' ValuePollingRateVisibleString, instead of a literal. It is read outside the lock above,
        ' and which sources show the polling rate is decided there. The default is 1 second.
        AddDouble("Value_DriverInterfacePollingRate", "Polling Rate -->", "Polling rate for Driver Interface item.", 1, OASUDI.m_UDIDriverSDK.ValuePollingRateVisibleString, "Seconds")
        ' Despite the DriverInterface prefix, this field depends on OPC_x_UA and on the
        ' driver-interface Device Read checkbox being clear. The default is 1 second.
        AddDouble("Value_DriverInterfacePublishingInterval", "Publishing Interval -->", "Publishing interval for OPC UA item.", 1, "Visible,Value_ParameterSource.OPC_x_UA & !Value_DriverInterfaceEnableDeviceRead.IsChecked", "Seconds")
        ' The condition excludes a long list of sources, including MQTT, Sparkplug_x_B and Kafka,
        ' and also hides the field while driver-interface Device Read is checked, in line with the
        ' help text that Device Read overrides keep-on-scan.
        AddBool("Value_DriverInterfaceKeepItemOnScan", "Keep Item on Scan", "With this option selected the communications to the item will always be enabled unless the Device Read option is selected.
When this option is disabled communications to the item will be enabled only when one or more clients are requesting the value from the Tag. If the point is trended, enabled for alarm monitoring with any one of the alarm limits enabled, or set as a Target output to another OPC Item this OPC Item will always be on scan regardless if there is a requesting client.", True, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.MTConnect & !Value_ParameterSource.File & !Value_ParameterSource.OPC & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.Azure_x_IoT & !Value_ParameterSource.GPIO & !Value_ParameterSource.MQTT & !Value_ParameterSource.Sparkplug_x_B & !Value_ParameterSource.Kafka & !Value_DriverInterfaceEnableDeviceRead.IsChecked")
        ' The enable-by-tag condition does not exclude MQTT, Sparkplug_x_B or Kafka, unlike Device
        ' Read at 311. The tag reference below repeats this exclusion list with IsChecked added.
        AddBool("Value_DriverInterfaceEnableComm", "Enable by Tag -->", "Enable or Disable communications based on a Tag.  When the value of the Tag defined is true the communications to the Item is enabled, when false it is disabled.", False, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.MTConnect & !Value_ParameterSource.File & !Value_ParameterSource.OPC & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.Azure_x_IoT & !Value_ParameterSource.CANBus & !Value_ParameterSource.GPIO")
        AddStr("Value_DriverInterfaceEnableCommTag", "", "The Tag that will enable or disable communications to the driver interface when the Enable by Tag property is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.MTConnect & !Value_ParameterSource.File & !Value_ParameterSource.OPC & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.UDP_x_Client_x_Tag  & !Value_ParameterSource.CANBus & !Value_ParameterSource.Azure_x_IoT & !Value_ParameterSource.GPIO & Value_DriverInterfaceEnableComm.IsChecked")
        ' Device Read defaults to False. Its exclusion list adds MQTT, Sparkplug_x_B and Kafka to
        ' the ones used for enable by tag.
        AddBool("Value_DriverInterfaceEnableDeviceRead", "Device Read -->", "When enabled the Tag defined for the Device Read will control communications to only read the item with when the tag transitions from false to true.  Normal polling communications is disabled if this property is enabled.", False, "Visible, !Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.MTConnect & !Value_ParameterSource.File & !Value_ParameterSource.OPC & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System  & !Value_ParameterSource.CANBus & !Value_ParameterSource.Azure_x_IoT & !Value_ParameterSource.GPIO & !Value_ParameterSource.MQTT & !Value_ParameterSource.Sparkplug_x_B & !Value_ParameterSource.Kafka & !Value_ParameterSource.UDP_x_Client_x_Tag")
        ' This tag reference repeats the Device Read exclusions and adds the IsChecked term. Both
        ' strings need to change together when a source is added.
        AddStr("Value_DriverInterfaceDeviceReadTag", "", "The Tag that will cause a read for the item when the value transitions from false to true if Device Read is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Simulation & !Value_ParameterSource.MTConnect & !Value_ParameterSource.File & !Value_ParameterSource.OPC & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.CANBus & !Value_ParameterSource.Azure_x_IoT & !Value_ParameterSource.GPIO & !Value_ParameterSource.MQTT & !Value_ParameterSource.Sparkplug_x_B & !Value_ParameterSource.Kafka & Value_DriverInterfaceEnableDeviceRead.IsChecked")

        ' The statistics reset is offered for every source except Value, Calculation, Time and
        ' System. The tag field below also needs the box to be ticked.
        AddBool("Value_QualityStatsResetByTag", "Quality Stats Reset by Tag -->", "Enable or Disable communications statistics based on a Tag.  When the value of the Tag defined transitions from false to true the communications statistics for the tag are reset.", False, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.Time & !Value_ParameterSource.System")
        AddStr("Value_QualityStatsResetTag", "", "The Tag that will reset the communications statistics when the value transitions from false to true.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.Calculation & !Value_ParameterSource.Time & !Value_ParameterSource.System & Value_QualityStatsResetByTag.IsChecked")

        ' The default is Ramp. Per the help text, Ramp and Random range over 0 to 99, Sine over -1
        ' to 1 on a 60-second cycle, and Toggle switches between true and false.
        AddEnum(Of SimulationTypes)("Value_SimulationType", "Simulation Type", "Ramp will increment in value from 0 to 99.
Sine will change value from -1 to 1 based on the time each 60 seconds.
Random will result in a random number with a range of 0 to 99
Toggle will transition between true and false", SimulationTypes.Ramp, "Visible,Value_ParameterSource.Simulation")
        ' The simulation rate is in seconds with a default of 1, and it shows only for the
        ' Simulation source.
        AddDouble("Value_SimulationRate", "Simulation Rate", "The rate of value changing for Simulation data.", 1, "Visible,Value_ParameterSource.Simulation", "Seconds")
        ' The bitmask fields need a numeric Data Type or Object, and a source other than Value,
        ' JSON or File. Worked example from the help text: 255 is binary 11111111, and masking
        ' with hex F keeps the low four bits, giving 15.
        AddBool("Value_EnableBitmask", "Enable Bitmask -->", "When enabled a Bitmask is applied on the source value.
Examples:
Source value 255, Bitmask is F, result is 15.
Source value 255, Bitmask is 1F, result is 31.
When writing to the tag the Bitmask is not used.", False, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.JSON & !Value_ParameterSource.File & (Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object)")
        ' The default FFFFFFFFFFFFFFFF is 16 hex digits, so all 64 bits are set and any value
        ' passes unchanged. With 1F only the low five bits survive, so 255 becomes 31. The mask is
        ' stored as a string.
        AddStr("Value_Bitmask", "Bitmask -->", "Bitmask to apply to source value when data type is an integer.
Valid range is 0 to FFFFFFFFFFFFFFFF
Examples:
Source value 255, Bitmask is F, result is 15.
Source value 255, Bitmask is 1F, result is 31.
When writing to the tag the Bitmask is not used.", "FFFFFFFFFFFFFFFF", "Visible,Value_EnableBitmask.IsChecked & !Value_ParameterSource.Value & !Value_ParameterSource.JSON & !Value_ParameterSource.File & (Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object)")
        ' Compress Bits needs Value_EnableBitmask to be ticked and uses the same source and
        ' numeric-type terms as the mask field. It defaults to False.
        AddBool("Value_BitmaskCompress", "Compress Bits", "When enabled a Bitmask that is applied compresses the masked bits to only the bit patter in the mask.
Examples:
Source value 238535, bits 101110100011011
Bitmask F - result is 11, bits 1011
Bitmask C - result is 2, bits 10
Bitmask C000 - result is 1, bit 1
Bitmask FF00 - result is 93, bits 1011101
Bitmask AAAA - result is 35, bits 0100011
When writing to the tag the Bitmask is not used.", False, "Visible,Value_EnableBitmask.IsChecked & !Value_ParameterSource.Value & !Value_ParameterSource.JSON & !Value_ParameterSource.File & (Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object)")
        ' The gain defaults to 1 and the offset to 0, so a raw 10 gives 10 × 1 + 0 = 10. With a
        ' gain of 2 and an offset of 5, a raw 10 gives 25, and a write of 25 goes out as (25 − 5)
        ' / 2 = 10.
        AddDouble("Value_Gain", "Gain -->", "The Gain is a multiplier to the raw incoming value except when the Data Source is Value:
Value = Raw Value * Gain + Offset
When writing to an item the calculation is reversed:
Output Value = (Value - Offset) / Gain", 1, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.JSON & !Value_ParameterSource.File & (Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object)")
        ' The offset has the same condition as the gain. When changing the numeric-type list,
        ' change both strings together so the pair never splits.
        AddDouble("Value_Offset", "Offset", "The Offset is an addition to the raw incoming value except when the Data Source is Value:
Value = Raw Value * Gain + Offset
When writing to an item the calculation is reversed:
Output Value = (Value - Offset) / Gain", 0, "Visible,!Value_ParameterSource.Value & !Value_ParameterSource.JSON & !Value_ParameterSource.File & (Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object)")

        ' Read Only is hidden for sources the help text treats as read-only anyway, such as
        ' Calculation, Tag and Time. The write fields above for SNMP and oBIX test this key.
        AddBool("Value_ReadOnlyValue", "Read Only", "When enabled the value of the parameter cannot be written to.", False, "Visible,!Value_ParameterSource.Calculation & !Value_ParameterSource.JSON & !Value_ParameterSource.Tag & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.Simulation & !Value_ParameterSource.MTConnect & !Value_ParameterSource.UDP_x_Client_x_Tag & !Value_ParameterSource.Sparkplug_x_B")
        ' Write Only is shown just for MQTT, Kafka and AWS_x_IoT_x_Gateway, the sources joined by
        ' | in its condition.
        AddBool("Value_WriteOnlyValue", "Write Only", "When enabled the value of the parameter will not be read from the source but will allow writes.", False, "Visible,Value_ParameterSource.MQTT | Value_ParameterSource.Kafka | Value_ParameterSource.AWS_x_IoT_x_Gateway")
        ' The help text is joined with OEM_Short_Product_Name twice. Trending is hidden for the
        ' JSON source, the JSON type and every array type.
        AddBool("Value_IsTrendPoint", "Trend Point", "Enable Trend Point to have the Parameter available for trending from " & OEM_Short_Product_Name & " Trend .NET and " & OEM_Short_Product_Name & " Web Trend.  You can data log a Parameter value without trending the point If desired.", False, "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")

        ' The high range defaults to 100 and the low range on the next line to 0. Both serve as
        ' the trend axis and, when Limit Writes is ticked, as the write limits, so by default a
        ' write of 150 falls outside 0 to 100.
        AddDouble("Value_HighRange", "High Range -->", "The Default Y Axis Range High For a trend pen and the high limit when Limit Writes is enabled.", 100, "Visible,!Value_ParameterSource.JSON & (Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object)")
        AddDouble("Value_LowRange", "Low Range", "The Default Y Axis Range Low For a trend pen and the low limit when Limit Writes is enabled.", 0, "Visible,!Value_ParameterSource.JSON & (Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object)")
        ' Limit Writes defaults to False and shares the numeric-type condition of the two range
        ' fields.
        AddBool("Value_LimitWrites", "Limit Writes within Range", "Limit writes from users and clients within the High Range and Low Range.", False, "Visible,!Value_ParameterSource.JSON & (Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object)")

        ' The enumerate fields show only for a String Data Type from a source other than Time,
        ' System or JSON. The list field below also needs this box to be ticked.
        AddBool("Value_OPCEnumerated", "Enumerate -->", "When enabled it will convert the integer value to the text from the item within the enumeration.", False, "Visible,Value_DataType.String & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.JSON")
        AddStr("Value_OPCEnumeratedValues", "", "The list of enumerations to return based on integer value for the index.  The string arrays are separated by a pipe character '|'", "", "Visible,Value_DataType.String & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.JSON & Value_OPCEnumerated.IsChecked")
        ' Worked example from the help text: with strings Test0|Test1|Test2 and index 123|456|789,
        ' the value 456 sits at position 1 of the index and so gives Test1. Without an index, the
        ' value 2 would give the third string.
        AddBool("Value_UseEnumeratedIndex", "Enumerate Index -->", "If the integer value for OPC Enumerate does not begin with 0 or is not continuous numbers to convert to the string array for OPC Enumerate you can enable Enumerate Index to provide an index array of integer values to convert to.
Following is an example
The value 123 should result in the string value Test0.
The value 456 should result in the string value Test1.
The value 789 should result in the string value Test2.
All other values will result in bad quality.
In OPC Enumerate specify Test0|Test1|Test2
In Enumerate Index specify 123|456|789
The integer arrays are separated by a pipe character '|'.", False, "Visible,Value_DataType.String & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.JSON")
        ' Unlike the neighbouring AddStr calls, no default and no input type are passed here; the
        ' help string is followed directly by the visibility string.
        AddStr("Value_EnumeratedIndex", "", "If the integer value for OPC Enumerate does not begin with 0 or is not continuous numbers to convert to the string array for OPC Enumerate you can enable Enumerate Index to provide an index array of integer values to convert to.
Following is an example
The value 123 should result in the string value Test0.
The value 456 should result in the string value Test1.
The value 789 should result in the string value Test2.
All other values will result in bad quality.
In OPC Enumerate specify Test0|Test1|Test2
In Enumerate Index specify 123|456|789
The integer arrays are separated by a pipe character '|'.", "Visible,Value_DataType.String & !Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.JSON & Value_UseEnumeratedIndex.IsChecked")

        ' The warning label is registered before the selector it depends on and is hidden only
        ' while the selector holds Normal_x_Bad_x_Quality, which is the default.
        AddStr("Value_SourceValuesOnBadQuality_Warning", "The value will be masked when Source When Bad is used.
The actual value will be unknown when the data quality is bad.", "", "The value will be masked when Source When Bad is used.
The actual value will be unknown when the data quality is bad.", BrateRa.ClassProperty.ePropInputType.Label, "Visible,!Value_SourceValuesOnBadQuality.Normal_x_Bad_x_Quality")
        ' The default is Normal_x_Bad_x_Quality, and the selector is hidden for Time, System and
        ' Simulation. Of the four options, three have their own fields below; Hold Sources To Last
        ' Good Value has none.
        AddEnum(Of SourceWhenBadTypes)("Value_SourceValuesOnBadQuality", "Source When Bad -->", "Allows the value and data quality to be overridden when the value quality is bad.
The following are the four (4) available options for Source When Bad:
Normal Bad Quality: When the data source is bad quality the result is bad quality. With Calculations any one of the source tags in the calculation being bad quality will cause the result to be bad quality.
Set Sources To Default Value: When the data source quality is bad the source value is overridden to be what is set as Default Value with the data type of Default Value Type. With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set to the Default Value when its individual data quality is bad. This will result in the calculation performing the equation with the remaining actual values with tags with good quality and overriding the values for the tags that are bad quality.
Hold Sources To Last Good Value:  When the data sources quality changes to bad quality the last good value will be used as the data source.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be held with its last good value when its individual data quality is bad. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with each individual tags last good quality.
Set Sources To Tag Value: When the data sources quality is bad the value from another " & OEM_Product_Name & " Tag will be used.  With Calculations that have multiple tag parameters as a source each individual tag value in the calculation will be set from the other Tag value. This will result in the calculation performing the equation with remaining actual values with tags with good quality and overriding the values for the tags that are bad quality with the assigned tag's value.", SourceWhenBadTypes.Normal_x_Bad_x_Quality, "Visible,!Value_ParameterSource.Time & !Value_ParameterSource.System & !Value_ParameterSource.Simulation")
        ' This flag defaults to True. It shows for the OPC or Tag source once Source When Bad is
        ' anything other than the default.
        AddBool("Value_OverrideOPCQualityOnBadQuality", "Override OPC Quality When Bad", "Forces good OPC quality onto the OPC Systems.NET OPC Server output when Source When Bad is set to anything other than Normal Bad Quality and the Data Source is an OPC Item.", True, "Visible,(Value_ParameterSource.OPC | Value_ParameterSource.Tag) & !Value_SourceValuesOnBadQuality.Normal_x_Bad_x_Quality").Detail("Passes the value onto the OPC Systems.NET OPC Server as good quality even though the underlying data source quality is bad, when the Data Source When Bad Quality is set to something other than the default of Normal Bad Quality and the Data Source is set to an OPC Item.")
        ' The default value type (Double_x_Float) and the default value ("0", stored as a string)
        ' appear only for Set_x_Sources_x_To_x_Default_x_Value.
        AddEnum(Of DefaultDataTypes)("Value_DefaultValueType", "Default Value Type -->", "The data type to use when the Source When Bad is set to Set Sources to Default Value. See Source When Bad for full description.", DefaultDataTypes.Double_x_Float, "Visible,Value_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Default_x_Value")
        AddStr("Value_DefaultValue", "Default Value", "The value to use when the Source When Bad is set to Set Sources to Default Value.  See Source When Bad for full description.", "0", "Visible,Value_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Default_x_Value")
        ' The substitute tag appears only for Set_x_Sources_x_To_x_Tag_x_Value.
        AddStr("Value_TagForSourceOnBadQuality", "Tag When Bad", "When Source When Bad is set to Set Sources To Tag Value this is the tag parameter to use for the value to set the source when the data quality is bad.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_SourceValuesOnBadQuality.Set_x_Sources_x_To_x_Tag_x_Value")

        ' Description, Units and the four Host IDs pass no visibility string, so they are
        ' registered for every source and Data Type.
        AddStr("Value_Desc", "Description", "Description of the Tag used as the default Trend Pen Description.
Also used as the default Alarm Text when an Alarm Limit is first enabled.", "")
        AddStr("Value_Units", "Units", "Engineering Units of the Tag used as the default Trend Pen Units.", "")

        AddStr("Value_SpBHostGroupID", "Host Group ID", "Sparkplug B Host Group ID.
Used for Tag Publish feature in Driver Interface and OAS MQTT Broker.", "")
        AddStr("Value_SpBHostEdgeNodeID", "Host Edge Node ID", "Sparkplug B Host Edge Node ID.
Used for Tag Publish feature in Driver Interface and OAS MQTT Broker.", "")
        AddStr("Value_SpBHostDeviceID", "Host Device ID", "Sparkplug B Host Device ID.
Used for Tag Publish feature in Driver Interface and OAS MQTT Broker.", "")
        AddStr("Value_SpBHostMetricName", "Host Metric Name", "Sparkplug B Host Metric Name.
Used for Tag Publish feature in Driver Interface and OAS MQTT Broker.", "")

        ' The document path is passed an empty visibility string instead of having the argument
        ' left out, and it uses the OpenFileName input type.
        AddStr("Value_Document", "Document", "The document path that is included in an alarm message.", BrateRa.ClassProperty.ePropInputType.OpenFileName, "")
        ' Alarm acknowledge allows Boolean alongside the numeric types and Object, and excludes
        ' the JSON source. Its Detail says acknowledgement happens only on a False-to-True change,
        ' so a value that stays True acknowledges once.
        AddBool("Value_EnableAlarmAck", "Acknowledge Alarms", "Automatically acknowledge the alarms in the groups listed under Alarm Groups to Acknowledge when the Tag Value transitions from False to True.", False, "Visible,(Value_DataType.Boolean | Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object) & !Value_ParameterSource.JSON").Detail("The alarms are acknowledged when the Tag Value transitions from False to True.  If the Tag Value remains True no further acknowledge will occur until the value goes to False and then True again. If you desire to acknowledge all alarms in the local service leave the Alarm Groups to Acknowledge field blank.")
        ' AddStrArr stores a list of groups with the UserGroups input type. The help text says an
        ' empty list means every alarm in the local service.
        AddStrArr("Value_AlarmAckGroups", "Alarm Groups to Ack", "When the Acknowledge Alarm Groups property is enabled this is the list of Alarm Groups that will determine which alarms will be acknowledged automatically when the Tag Value transitions from False to True. If you desire to acknowledge all alarms in the local service leave this field blank.", BrateRa.ClassProperty.ePropInputType.UserGroups, "Visible,(Value_DataType.Boolean | Value_DataType.Double_x_Float | Value_DataType.Single_x_Float | Value_DataType.SByte | Value_DataType.Byte | Value_DataType.Short_x_Integer | Value_DataType.Unsigned_x_Short_x_Integer | Value_DataType.Integer | Value_DataType.Unsigned_x_Integer | Value_DataType.Long_x_Integer | Value_DataType.Unsigned_x_Long_x_Integer | Value_DataType.Object) & !Value_ParameterSource.JSON & Value_EnableAlarmAck.IsChecked")

        ' The date-range fields share the non-array, non-JSON condition. Start and End also need
        ' Value_DateRangeDisable to be ticked.
        AddBool("Value_DateRangeDisable", "Alarms Date Disable -->", "Disable the alarms for the Tag between a Start date and End date.", False, "Visible,!Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.JSON")
        ' AddDate for the start has an empty help string, and its label ends in an arrow so it
        ' lines up with the End field below, which carries the shared help text.
        AddDate("Value_DateRangeDisableStart", "Start: -->", "", "Visible,Value_DateRangeDisable.IsChecked & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.JSON")
        AddDate("Value_DateRangeDisableEnd", "End:", "The alarms will be disabled between the 2 dates specified.", "Visible,Value_DateRangeDisable.IsChecked & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.JSON")

        ' The daily window uses four integer fields, all defaulting to 0, so a freshly ticked box
        ' gives a window from 0:00 to 0:00.
        AddBool("Value_DailyTimeRangeDisable", "Alarms Daily Disable -->", "Disable the alarms for the Tag daily between the Start Hour and Minute and the End Hour and Minute.", False, "Visible,!Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.JSON")
        AddInt("Value_DailyTimeRangeDisableStartHour", "-->", "", 0, , "Visible,Value_DailyTimeRangeDisable.IsChecked & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.JSON")
        AddInt("Value_DailyTimeRangeDisableStartMinute", ": -->", "", 0, , "Visible,Value_DailyTimeRangeDisable.IsChecked & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.JSON")
        AddInt("Value_DailyTimeRangeDisableEndHour", "to -->", "", 0, , "Visible,Value_DailyTimeRangeDisable.IsChecked & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.JSON")
        ' The help text for the whole window sits only on this last field. The three fields before
        ' it have empty help strings.
        AddInt("Value_DailyTimeRangeDisableEndMinute", ":", "The alarms will be disabled between the 2 times specified in hours and minutes.", 0, , "Visible,Value_DailyTimeRangeDisable.IsChecked & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & !Value_ParameterSource.JSON")

        ' Time On and Counts is hidden for the JSON source, the JSON type and every array type.
        ' Each of its dependent fields below adds Value_TimeOnAndCountEnable.IsChecked to that
        ' same condition.
        AddBool("Value_TimeOnAndCountEnable", "Enable Time On and Counts", "When enabled it will keep track of how long a Boolean value is true and how many times it transitions to True.
The Time On And Counts feature will keep track of the following
How Long the point is on for the current instance.
How Long the point is on for the current day.
How Long the point is on for Period 1.
How Long the point is on for Period 2.
How Long the point has been on for all of time.
How many times the point has transitioned for the current day.
How many times the point has transitioned for Period 1.
How many times the point has transitioned for Period 2.
How many times the point has transitioned for all of time.", False, "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        ' The daily reset hour and minute both default to 0, so with no changes the current-day
        ' figures reset at 0:00.
        AddInt("Value_TimeOnAndCountCurrentDayResetHour", "Daily Reset -->", "", 0, , "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & Value_TimeOnAndCountEnable.IsChecked")
        AddInt("Value_TimeOnAndCountCurrentDayResetMinute", ":", "The time of day that the Time On and Counts is reset for the time and counts for the Current Day.", 0, , "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & Value_TimeOnAndCountEnable.IsChecked")
        ' Time On values default to Hours.
        AddEnum(Of TimeOnTypes)("Value_TimeOnUnits", "Time On Units", "The Time On values can be returned as Hours, Minutes, or Seconds.", TimeOnTypes.Hours, "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & Value_TimeOnAndCountEnable.IsChecked")
        ' Period 1 and Period 2 are measured in minutes and default to 0. For example, a 24-hour
        ' period is 24 × 60 = 1440.
        AddDouble("Value_TimeOnAndCountPeriod1Minutes", "Period 1 -->", "The total time in minutes to track for Period 1 of Time On and Counts.", 0, "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & Value_TimeOnAndCountEnable.IsChecked", "Minutes")
        AddDouble("Value_TimeOnAndCountPeriod2Minutes", "Period 2", "The total time in minutes to track for Period 2 of Time On and Counts.", 0, "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & Value_TimeOnAndCountEnable.IsChecked", "Minutes")
        ' The reset tag field below needs both this box and the enable box to be ticked.
        AddBool("Value_ResetTimeOnAndCount", "Reset Time On and Counts Tag -->", "When enabled the Time On and Counts totals are reset when the Boolean Tag defined transitions from False to True.", False, "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & Value_TimeOnAndCountEnable.IsChecked")
        AddStr("Value_ResetTimeOnAndCountTag", "", "The Boolean Tag that will reset the Time On and Counts totals when its value transitions from False to True.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String & Value_TimeOnAndCountEnable.IsChecked & Value_ResetTimeOnAndCount.IsChecked")

        ' According to the help text, resets move the running total into .TotalPrevious. Every
        ' total field below needs Value_Total_Enable to be ticked.
        AddBool("Value_Total_Enable", "Enable Total", "When enabled a total of the tag value will be accumulated as the Sample Rate specified.
The total will be accessible as .Total
When the total is reset by day, month, or tag the current Total will be moved to .TotalPrevious", False, "Visible,!Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")

        ' Total Active defaults to True and is hidden once Total Active by Tag is ticked. The tag
        ' field at 447 appears in its place, so only one way of controlling activity is ever
        ' shown.
        AddBool("Value_Total_Active", "Total Active", "When enabled totalizing is active at the specified sample rate.
When disabled totalizing is paused.", True, "Visible,Value_Total_Enable.IsChecked & !Value_Total_Active_By_Tag.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        AddBool("Value_Total_Active_By_Tag", "Total Active by Tag -->", "When enabled totalizing state is controlled by Boolean Tag.", False, "Visible,Value_Total_Enable.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        AddStr("Value_Total_Active_Tag", "", "The Boolean Tag and parameter that will activate or pause totalizing when Total Active by Tag is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_Total_Enable.IsChecked & Value_Total_Active_By_Tag.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")

        ' The sample rate is an integer in seconds with a default of 1. With a value of 10 and a
        ' gain of 1, each sample adds 10, so one minute adds 600 to the initial total.
        AddInt("Value_Total_Sample_Rate", "Total Sample Rate", "The rate at which the value * gain is added to the total in seconds.", 1, "Visible,Value_Total_Enable.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String", "Seconds")
        ' The gain defaults to 1 and is hidden while Total Gain by Tag is ticked, in favour of the
        ' tag field at 453. A gain of −1 makes each sample reduce the total.
        AddDouble("Value_Total_Gain", "Total Gain", "The gain will be multiplied to the value before adding to the total.
Use a negative gain or value if you want the total to decrease on each sample.", 1, "Visible,Value_Total_Enable.IsChecked & !Value_Total_Gain_By_Tag.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        AddBool("Value_Total_Gain_By_Tag", "Total Gain by Tag -->", "When enabled the gain to multiply to the value is controlled by Tag.", False, "Visible,Value_Total_Enable.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        AddStr("Value_Total_Gain_Tag", "", "The Tag and parameter that will set the Total Gain when Total Gain by Tag is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_Total_Enable.IsChecked & Value_Total_Gain_By_Tag.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        ' The initial value, default 0, is what every kind of reset (daily, monthly or by tag)
        ' sets the total back to.
        AddDouble("Value_Total_Initial", "Total Initial Value", "The value that the total will be initialized to when the total is reset.", 0, "Visible,Value_Total_Enable.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        ' Daily reset defaults to False. Monthly reset at 457 is hidden once daily is ticked, so
        ' only one of the two can be chosen in the sheet.
        AddBool("Value_Total_Reset_Daily", "Total Reset Daily -->", "When enabled the total is set to the Total Initial Value on the reset hour and minute.
The current Total and TotalSamples are also passed to the TotalPrevious and TotalPreviousSamples", False, "Visible,Value_Total_Enable.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        AddBool("Value_Total_Reset_Monthly", "Total Reset Monthly -->", "When enabled the total is set to the Total Initial Value on the reset hour and minute on the first day of the month.
The current Total and TotalSamples are also passed to the TotalPrevious and TotalPreviousSamples", False, "Visible,Value_Total_Enable.IsChecked & !Value_Total_Reset_Daily.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        ' The reset hour and minute appear when either daily or monthly reset is ticked, and both
        ' default to 0. For monthly reset this means 0:00 on the first day of the month.
        AddInt("Value_Total_Reset_Hour", " -->", "", 0, , "Visible,(Value_Total_Reset_Daily.IsChecked | Value_Total_Reset_Monthly.IsChecked) & Value_Total_Enable.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        AddInt("Value_Total_Reset_Minute", ":", "The time of day that the Total is reset to the Initial value when Daily or Monthly reset is enabled.", 0, , "Visible,(Value_Total_Reset_Daily.IsChecked | Value_Total_Reset_Monthly.IsChecked) & Value_Total_Enable.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        ' Reset by Tag has no condition linking it to daily or monthly, so it can be ticked
        ' alongside either of them.
        AddBool("Value_Total_Reset_By_Tag", "Total Reset by Tag -->", "When enabled a Boolean tag transition from false to true will set the total to the Total Initial Value.
The current Total and TotalSamples are also passed to the TotalPrevious and TotalPreviousSamples", False, "Visible,Value_Total_Enable.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")
        ' The reset tag reference needs both Value_Total_Enable and Value_Total_Reset_By_Tag to be
        ' ticked.
        AddStr("Value_Total_Reset_Tag", "", "The Boolean Tag and parameter that will reset the Total to the Total Initial Value when Total Reset by Tag is enabled.", BrateRa.ClassProperty.ePropInputType.Tag, "Visible,Value_Total_Enable.IsChecked & Value_Total_Reset_By_Tag.IsChecked & !Value_ParameterSource.JSON & !Value_DataType.JSON & !Value_DataType.Array_x_Double_x_Float & !Value_DataType.Array_x_Single_x_Float & !Value_DataType.Array_x_Integer & !Value_DataType.Array_x_Byte & !Value_DataType.Array_x_Boolean & !Value_DataType.Array_x_String")

        ' This closes the tab opened by BeginTab("TabValue", ...) at the top of the method. The
        ' name passed here is "Value", the title used there, not the "TabValue" key.
        EndTab("Value") 'end value tab

    End Sub

End Class
