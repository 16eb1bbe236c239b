' Builds the header row for a tag CSV export as two results that run side by side: one delimited
' String of display captions, and an array of dotted keys with one key per caption in the same
' order. A fixed "Tag" cell comes first. Then each recognized entry of ParametersArray gets a
' block of columns, followed by optional iOPS columns, a fixed "Last Column" and optional tag
' group columns. What goes into a block depends on shared state read at call time: the UDI
' property and driver name lists (read under a lock), the OEM_ZALDETOR flag, MaxGroupDepth() and
' GroupCSVProperties. Each caption is appended together with its key, so the i-th caption and the
' i-th key always describe the same column.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Collections.Concurrent
Imports OASSecurityIGCC
Imports System.IO
Imports System.Text.Json
Partial Friend Class OASTags

    ''' <summary>
    ''' IncludeGroupColumns defaults to False, which leaves "Last Column" as the final cell. The
    ''' result is a two-slot Object array rather than a typed pair, so a caller has to cast slot 0
    ''' to String and slot 1 to a String array. Nothing is cached. Each call rebuilds both results
    ''' from the current shared state, so two calls can differ if the UDI names, the OEM flag or the
    ''' group depth change in between.
    ''' </summary>
    Friend Shared Function CSVHeaderString(Optional ByVal IncludeGroupColumns As Boolean = False) As Object()

        ' TagLevel is used only by the group loop near the end, where it counts levels starting at
        ' 1.
        Dim TagLevel As Integer
        ' CSVString grows by plain concatenation, one caption and one delimiter at a time, and is
        ' never trimmed afterwards. The delimiter placement below is therefore the whole framing
        ' of the row.
        Dim CSVString As String
        ' CSVList collects the keys. Its final Count equals the number of captions in CSVString,
        ' because each Add below is paired with exactly one caption append.
        Dim CSVList As New System.Collections.Generic.List(Of String)
        ' In Visual Basic this declares upper bound 1, so the array has two slots, index 0 and
        ' index 1. Both are filled just before the return.
        Dim ReturnArray(1) As Object
        ' Parameter holds each ParametersArray entry in turn. It is both the caption prefix before
        ' " - " and the first segment of every key in that entry's block.
        Dim Parameter As String

        ' The first cell is "Tag", and its key is "Tag" as well. It is the only per-row column
        ' without a category.
        CSVString = "Tag"
        ' The key list starts with the same "Tag" entry, so key index 0 lines up with caption 0.
        CSVList.Add("Tag")
        ' After this line the text is "Tag" plus one delimiter, and the next caption starts
        ' directly after it.
        CSVString = CSVString & CSVDelimiter

        ' Example with ParametersArray holding only "Value", no UDI names, the OEM flag off and no
        ' groups. The row starts "Tag", "Value - Data Type", "Value - Value", "Value - Quality"
        ' and ends "Value - Total Reset Tag", "Last Column".
        For Each Parameter In ParametersArray

            ' Only these seven parameters produce columns; every other entry in ParametersArray is
            ' skipped entirely. Columns come out in ParametersArray order, and a parameter listed
            ' twice gets its whole block twice. Inside the block, "Value" gets the tag-level
            ' extras, and the six alarm limits get the alarm settings.
            If Parameter = "Value" Or Parameter = "HighHighAlarmLimit" Or Parameter = "HighAlarmLimit" Or Parameter = "LowAlarmLimit" Or Parameter = "LowLowAlarmLimit" Or Parameter = "DigitalAlarmLimit" Or Parameter = "ROCAlarmLimit" Then
                ' For "Value", "Data Type" comes before the value column. The limits start
                ' directly with their value column.
                If Parameter = "Value" Then
                    ' Keys are built as parameter, category and field joined by dots. For "Value"
                    ' this gives "Value.Value.Data Type": the first "Value" is the parameter and
                    ' the second is the category.
                    CSVString = CSVString & Parameter & " - Data Type"
                    CSVList.Add(Parameter & ".Value.Data Type")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' For a limit the caption is, for example, "HighAlarmLimit - Value" and the key is
                ' "HighAlarmLimit.Value.Value". This is the first column of every limit block.
                CSVString = CSVString & Parameter & " - Value"
                CSVList.Add(Parameter & ".Value.Value")
                CSVString = CSVString & CSVDelimiter

                ' Quality, Trim At First Null and the three bitmask columns exist only for
                ' "Value". They sit between the value column and Gain.
                If Parameter = "Value" Then
                    ' This Quality column is keyed under the Value category as
                    ' "Value.Value.Quality". It is separate from the Quality category used by the
                    ' bad-quality columns further down.
                    CSVString = CSVString & Parameter & " - Quality"
                    CSVList.Add(Parameter & ".Value.Quality")
                    CSVString = CSVString & CSVDelimiter
                    CSVString = CSVString & Parameter & " - Trim At First Null"
                    CSVList.Add(Parameter & ".Value.Trim At First Null")
                    CSVString = CSVString & CSVDelimiter
                    CSVString = CSVString & Parameter & " - Enable Bitmask"
                    CSVList.Add(Parameter & ".Value.Enable Bitmask")
                    CSVString = CSVString & CSVDelimiter
                    ' Concatenating " - " and "Bitmask" gives the same caption as the single
                    ' literal " - Bitmask". Both styles of caption building in this method produce
                    ' identical text, so a search for a caption must allow for either form.
                    CSVString = CSVString & Parameter & " - " & "Bitmask"
                    CSVList.Add(Parameter & ".Value.Bitmask")
                    CSVString = CSVString & CSVDelimiter
                    CSVString = CSVString & Parameter & " - " & "Bitmask Compress"
                    CSVList.Add(Parameter & ".Value.Bitmask Compress")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' DigitalAlarmLimit has no Gain or Offset columns, but still gets High Range and
                ' Low Range just below.
                If Parameter <> "DigitalAlarmLimit" Then
                    ' Gain and Offset share the Value category, giving keys such as
                    ' "LowAlarmLimit.Value.Gain".
                    CSVString = CSVString & Parameter & " - Gain"
                    CSVList.Add(Parameter & ".Value.Gain")
                    CSVString = CSVString & CSVDelimiter
                    CSVString = CSVString & Parameter & " - Offset"
                    CSVList.Add(Parameter & ".Value.Offset")
                    CSVString = CSVString & CSVDelimiter
                End If

                CSVString = CSVString & Parameter & " - High Range"
                CSVList.Add(Parameter & ".Value.High Range")
                CSVString = CSVString & CSVDelimiter
                CSVString = CSVString & Parameter & " - Low Range"
                CSVList.Add(Parameter & ".Value.Low Range")
                CSVString = CSVString & CSVDelimiter

                ' DigitalAlarmLimit also has no "Limit Writes" column.
                If Parameter <> "DigitalAlarmLimit" Then
                    CSVString = CSVString & Parameter & " - Limit Writes"
                    CSVList.Add(Parameter & ".Value.Limit Writes")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' "Out Of Range" is written only for HighHighAlarmLimit, HighAlarmLimit,
                ' LowAlarmLimit and LowLowAlarmLimit. "Value", DigitalAlarmLimit and ROCAlarmLimit
                ' never get it.
                If Parameter <> "DigitalAlarmLimit" And Parameter <> "Value" And Parameter <> "ROCAlarmLimit" Then
                    ' For HighHighAlarmLimit the caption is "HighHighAlarmLimit - Out Of Range"
                    ' and the key is "HighHighAlarmLimit.Value.Out Of Range". This column sits
                    ' between Limit Writes and Read Only Value.
                    CSVString = CSVString & Parameter & " - Out Of Range"
                    CSVList.Add(Parameter & ".Value.Out Of Range")
                    CSVString = CSVString & CSVDelimiter
                End If

                CSVString = CSVString & Parameter & " - " & "Read Only Value"
                CSVList.Add(Parameter & ".Value.Read Only Value")
                CSVString = CSVString & CSVDelimiter

                ' Only "Value" has a "Write Only Value" column. "Read Only Value" above applies to
                ' all seven parameters.
                If Parameter = "Value" Then
                    CSVString = CSVString & Parameter & " - " & "Write Only Value"
                    CSVList.Add(Parameter & ".Value.Write Only Value")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' Source, System Counter and System Drive close the Value-category part of the
                ' block. The keys after them switch to the Drivers, Simulation, Network and
                ' Quality categories.
                CSVString = CSVString & Parameter & " - " & "Source"
                CSVList.Add(Parameter & ".Value.Source")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "System Counter"
                CSVList.Add(Parameter & ".Value.System Counter")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "System Drive"
                CSVList.Add(Parameter & ".Value.System Drive")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "SNMP OID"
                CSVList.Add(Parameter & ".Drivers.SNMP.SNMP OID")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "SNMP Write Type"
                CSVList.Add(Parameter & ".Drivers.SNMP.SNMP Write Type")
                CSVString = CSVString & CSVDelimiter

                ' The oBIX columns exist only for "Value", while the SNMP columns before them
                ' apply to all seven parameters.
                If Parameter = "Value" Then
                    ' The oBIX keys use the same four-part form, "Value.Drivers.oBIX.<field>", and
                    ' add six columns to the "Value" block.
                    CSVString = CSVString & Parameter & " - " & "oBIX Href"
                    CSVList.Add(Parameter & ".Drivers.oBIX.oBIX Href")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "oBIX Field"
                    CSVList.Add(Parameter & ".Drivers.oBIX.oBIX Field")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "oBIX Value Child"
                    CSVList.Add(Parameter & ".Drivers.oBIX.oBIX Value Child")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "oBIX Write Method"
                    CSVList.Add(Parameter & ".Drivers.oBIX.oBIX Write Method")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "oBIX Write Operation"
                    CSVList.Add(Parameter & ".Drivers.oBIX.oBIX Write Operation")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "oBIX Override Duration"
                    CSVList.Add(Parameter & ".Drivers.oBIX.oBIX Override Duration")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' Simulation Rate and Simulation Type are keyed under their own Simulation
                ' category, not under Drivers, for example "ROCAlarmLimit.Simulation.Simulation
                ' Type".
                CSVString = CSVString & Parameter & " - " & "Simulation Rate"
                CSVList.Add(Parameter & ".Simulation.Simulation Rate")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Simulation Type"
                CSVList.Add(Parameter & ".Simulation.Simulation Type")
                CSVString = CSVString & CSVDelimiter

                ' OPC Item is the first of the OPC Classic keys. The rest of that driver's
                ' columns, from OPC Update Rate on, come much later, after TagID, so the OPC
                ' Classic columns are not contiguous in the row.
                CSVString = CSVString & Parameter & " - " & "OPC Item"
                CSVList.Add(Parameter & ".Drivers.OPC Classic.OPC Item")
                CSVString = CSVString & CSVDelimiter

                ' Tag Client Item and UDP Client Item use a Network category with no driver
                ' segment, giving three-part keys such as "Value.Network.Tag Client Item".
                CSVString = CSVString & Parameter & " - " & "Tag Client Item"
                CSVList.Add(Parameter & ".Network.Tag Client Item")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "UDP Client Item"
                CSVList.Add(Parameter & ".Network.UDP Client Item")
                CSVString = CSVString & CSVDelimiter

                ' The bad-quality columns share the Quality category, so "Value.Quality.Source
                ' Values On Bad Quality" is a different key family from "Value.Value.Quality" near
                ' the top of the block.
                CSVString = CSVString & Parameter & " - " & "Source Values On Bad Quality"
                CSVList.Add(Parameter & ".Quality.Source Values On Bad Quality")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Override OPC Quality On Bad Quality"
                CSVList.Add(Parameter & ".Quality.Override OPC Quality On Bad Quality")
                CSVString = CSVString & CSVDelimiter

                ' "Default Value Type On Bad Quality" exists only for "Value". It sits between the
                ' override column and "Default Value On Bad Quality".
                If Parameter = "Value" Then
                    CSVString = CSVString & Parameter & " - " & "Default Value Type On Bad Quality"
                    CSVList.Add(Parameter & ".Quality.Default Value Type On Bad Quality")
                    CSVString = CSVString & CSVDelimiter
                End If

                CSVString = CSVString & Parameter & " - " & "Default Value On Bad Quality"
                CSVList.Add(Parameter & ".Quality.Default Value On Bad Quality")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Tag For Source On Bad Quality"
                CSVList.Add(Parameter & ".Quality.Tag For Source On Bad Quality")
                CSVString = CSVString & CSVDelimiter

                ' Is Trend Point is keyed under a Trend category that no other column in this
                ' method uses.
                CSVString = CSVString & Parameter & " - " & "Is Trend Point"
                CSVList.Add(Parameter & ".Trend.Is Trend Point")
                CSVString = CSVString & CSVDelimiter

                ' Only the alarm limits get "Time Stamp Offset Hours".
                If Parameter <> "Value" Then
                    ' For a limit the key reads, for example, "LowLowAlarmLimit.Time.Time Stamp
                    ' Offset Hours". It sits right before the alarm-text position.
                    CSVString = CSVString & Parameter & " - Time Stamp Offset Hours"
                    CSVList.Add(Parameter & ".Time.Time Stamp Offset Hours")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' The description and the alarm text share this column position. "Value" gets
                ' "Desc" under Common, and each limit gets "Alarm Text" under Alarm. The text and
                ' the key are chosen in two separate Ifs, which must stay in step.
                If Parameter = "Value" Then
                    CSVString = CSVString & Parameter & " - Desc"
                Else
                    CSVString = CSVString & Parameter & " - Alarm Text"
                End If

                If Parameter = "Value" Then
                    CSVList.Add(Parameter & ".Common.Desc")
                Else
                    CSVList.Add(Parameter & ".Alarm.Alarm Text")
                End If

                ' A single delimiter serves whichever of the two cells was written above.
                CSVString = CSVString & CSVDelimiter

                ' The three Set Alarm Text columns follow the alarm text column for each limit.
                If Parameter <> "Value" Then
                    ' The Set Alarm Text keys sit in the Alarm category next to Alarm Text, so
                    ' each limit gets four adjacent Alarm keys at this point: Alarm Text and the
                    ' three Set Alarm Text columns.
                    CSVString = CSVString & Parameter & " - Set Alarm Text"
                    CSVList.Add(Parameter & ".Alarm.Set Alarm Text")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Set Alarm Text Tag"
                    CSVList.Add(Parameter & ".Alarm.Set Alarm Text Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Set Alarm Text Calculation"
                    CSVList.Add(Parameter & ".Alarm.Set Alarm Text Calculation")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' Only DigitalAlarmLimit gets the two Text Append columns, placed before Units.
                If Parameter = "DigitalAlarmLimit" Then
                    ' With the Text Append pair, DigitalAlarmLimit has six Alarm keys in a row
                    ' here, against four for the other limits.
                    CSVString = CSVString & Parameter & " - Text Append True"
                    CSVList.Add(Parameter & ".Alarm.Text Append True")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Text Append False"
                    CSVList.Add(Parameter & ".Alarm.Text Append False")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' Units, Document and TagID use the Common category. For "Value" they directly
                ' follow Desc, which is also Common, so four Common columns sit together. For a
                ' limit, the Common columns start here after the Alarm keys.
                CSVString = CSVString & Parameter & " - Units"
                CSVList.Add(Parameter & ".Common.Units")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - Document"
                CSVList.Add(Parameter & ".Common.Document")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "TagID"
                CSVList.Add(Parameter & ".Common.TagID")
                CSVString = CSVString & CSVDelimiter

                ' OPC Update Rate and OPC Access Path resume the OPC Classic keys begun by OPC
                ' Item earlier in the block, for example "HighAlarmLimit.Drivers.OPC Classic.OPC
                ' Access Path".
                CSVString = CSVString & Parameter & " - " & "OPC Update Rate"
                CSVList.Add(Parameter & ".Drivers.OPC Classic.OPC Update Rate")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPC Access Path"
                CSVList.Add(Parameter & ".Drivers.OPC Classic.OPC Access Path")
                CSVString = CSVString & CSVDelimiter

                ' The enumeration and Keep On Scan columns under OPC Classic exist only for
                ' "Value". They sit between Access Path and Enable Device Read.
                If Parameter = "Value" Then
                    CSVString = CSVString & Parameter & " - " & "OPC Enumerated"
                    CSVList.Add(Parameter & ".Drivers.OPC Classic.OPC Enumerated")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "OPC Enumerated Values"
                    CSVList.Add(Parameter & ".Drivers.OPC Classic.OPC Enumerated Values")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "Use Enumerated Index"
                    CSVList.Add(Parameter & ".Drivers.OPC Classic.Use Enumerated Index")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "Enumerated Index"
                    CSVList.Add(Parameter & ".Drivers.OPC Classic.Enumerated Index")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "Keep OPC Item On Scan"
                    CSVList.Add(Parameter & ".Drivers.OPC Classic.Keep OPC Item On Scan")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' These four device-read and comm columns close the OPC Classic group for all
                ' seven parameters. For "Value" they follow the five enumeration and scan columns.
                CSVString = CSVString & Parameter & " - " & "Enable Device Read"
                CSVList.Add(Parameter & ".Drivers.OPC Classic.Enable Device Read")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Device Read Tag"
                CSVList.Add(Parameter & ".Drivers.OPC Classic.Device Read Tag")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPC Enable Comm"
                CSVList.Add(Parameter & ".Drivers.OPC Classic.OPC Enable Comm")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPC Enable Comm Tag"
                CSVList.Add(Parameter & ".Drivers.OPC Classic.OPC Enable Comm Tag")
                CSVString = CSVString & CSVDelimiter

                ' Driver Interface keys have no driver segment. "Value.Drivers.Driver Interface"
                ' has three parts, unlike the four-part OPC Classic keys just before it.
                CSVString = CSVString & Parameter & " - " & "Driver Interface"
                CSVList.Add(Parameter & ".Drivers.Driver Interface")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Driver Interface Polling Rate"
                CSVList.Add(Parameter & ".Drivers.Driver Interface Polling Rate")
                CSVString = CSVString & CSVDelimiter

                ' Only "Value" has "Keep Item On Scan" for the driver interface.
                If Parameter = "Value" Then
                    CSVString = CSVString & Parameter & " - " & "Driver Interface Keep Item On Scan"
                    CSVList.Add(Parameter & ".Drivers.Driver Interface Keep Item On Scan")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' The Driver Interface group is six columns for a limit and seven for "Value",
                ' counting Keep Item On Scan.
                CSVString = CSVString & Parameter & " - " & "Driver Interface Enable Device Read"
                CSVList.Add(Parameter & ".Drivers.Driver Interface Enable Device Read")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Driver Interface Device Read Tag"
                CSVList.Add(Parameter & ".Drivers.Driver Interface Device Read Tag")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Driver Interface Enable Comm"
                CSVList.Add(Parameter & ".Drivers.Driver Interface Enable Comm")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Driver Interface Enable Comm Tag"
                CSVList.Add(Parameter & ".Drivers.Driver Interface Enable Comm Tag")
                CSVString = CSVString & CSVDelimiter

                ' The Quality Stats Reset columns are written for "Value" only, and come before
                ' the UDI driver columns.
                If Parameter = "Value" Then
                    ' These two keys use the Quality category like the bad-quality columns
                    ' earlier, although they are placed here in the column order.
                    CSVString = CSVString & Parameter & " - Quality Stats Reset By Tag"
                    CSVList.Add(Parameter & ".Quality.Quality Stats Reset By Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Quality Stats Reset Tag"
                    CSVList.Add(Parameter & ".Quality.Quality Stats Reset Tag")
                    CSVString = CSVString & CSVDelimiter
                End If


                ' Both name lists are read inside a lock on m_AllDriversConfig, so the count and
                ' the values stay consistent for one parameter's loop. The lock is taken again for
                ' each parameter. These columns are inserted per parameter between the driver
                ' interface columns and the MTConnect columns, so their position depends on how
                ' many UDI property names exist at export time.
                SyncLock OASUDI.m_UDIDriverSDK.m_AllDriversConfig

                    ' The upper bound Count - 1 is evaluated once when the loop starts, as a
                    ' Visual Basic For loop does. With an empty list the bound is -1, the body
                    ' does not run and no UDI columns appear. With N names, each of the seven
                    ' parameters gets N columns here, in list order.
                    For UDINameIndex As Integer = 0 To OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList.Count - 1

                        ' The list items are converted with CType, so an item that is not a String
                        ' raises an error here and no header is returned.
                        Dim ModuleName As String = CType(OASUDI.m_UDIDriverSDK.AllTagUDIPropertyNamesList(UDINameIndex), String)
                        ' Driver property names come in encoded form: "_x_" becomes a space and
                        ' "_y_" becomes a hyphen. "__" splits the module part from the property
                        ' part. For "My_x_Driver__Poll_y_Rate" the name becomes "My
                        ' Driver__Poll-Rate", the header cell is "Value - My Driver Poll-Rate",
                        ' and the key is "Value.Drivers.<driver name>.Poll-Rate".
                        ModuleName = ModuleName.Replace("_x_", " ").Replace("_y_", "-")
                        ' The header text keeps the module part, with "__" turned into a space.
                        ' The key drops the module part, because the driver name is placed in its
                        ' own key segment.
                        Dim ModuleNameCSV As String = ModuleName.Replace("__", " ")
                        ' IndexOf gives the start of the first "__", so Remove drops the module
                        ' part plus the two underscores. In the example the index is 9 and 11
                        ' characters are removed. If a name has no "__", IndexOf is -1 and only
                        ' the first character is removed.
                        Dim ModuleNameLength As Integer = ModuleName.IndexOf("__")
                        ' ModuleNameCSV must be taken before this Remove, because after it
                        ' ModuleName holds only the property part used in the key, while the
                        ' caption needs the full decoded text.
                        ModuleName = ModuleName.Remove(0, ModuleNameLength + 2)
                        ' The driver name is read at the same index as the property name. The two
                        ' lists are taken as parallel, so both must have at least Count entries of
                        ' the property list.
                        Dim ModuleDriverName As String = CType(OASUDI.m_UDIDriverSDK.AllTagUDIDriverNamesList(UDINameIndex), String)
                        ' The driver name gets the same "_x_" and "_y_" decoding as the property
                        ' name but no "__" handling, so a "__" inside a driver name stays in the
                        ' key as two underscores.
                        ModuleDriverName = ModuleDriverName.Replace("_x_", " ").Replace("_y_", "-")

                        ' The caption joins the parameter and the full decoded name. The key
                        ' instead puts the driver name in the third segment and the property part
                        ' in the fourth, so UDI captions and keys differ in more than spacing.
                        CSVString = CSVString & Parameter & " - " & ModuleNameCSV
                        CSVList.Add(Parameter & ".Drivers." & ModuleDriverName & "." & ModuleName)
                        CSVString = CSVString & CSVDelimiter
                    Next
                End SyncLock

                ' The MTConnect and BACnet columns are written for "Value" only. They follow the
                ' UDI driver columns and come before the Database columns.
                If Parameter = "Value" Then
                    ' The 14 MTConnect and 9 BACnet columns add 23 columns to the "Value" block,
                    ' all with four-part keys under Drivers.
                    CSVString = CSVString & Parameter & " - MTConnect Data Type"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Data Type")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Id"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Id")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Name"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Name")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Type"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Type")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Sub Type"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Sub Type")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Category"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Category")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Statistic"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Statistic")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Representation"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Representation")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Native Units"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Native Units")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Units"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Units")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Native Scale"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Native Scale")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Significant Digits"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Significant Digits")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Sample Rate"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Sample Rate")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - MTConnect Coordinate System"
                    CSVList.Add(Parameter & ".Drivers.MTConnect.MTConnect Coordinate System")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Device Instance"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Device Instance")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Object Type"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Object Type")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Object Instance"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Object Instance")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Property"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Property")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Property Number"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Property Number")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Array Index"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Array Index")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Write Priority"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Write Priority")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Use COV"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Use COV")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - BACnet Release After"
                    CSVList.Add(Parameter & ".Drivers.BACnet.BACnet Release After")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' From here the Database, Modbus, CANBus, AB and Siemens groups (11, 12, 3, 2 and
                ' 3 columns) are written for all seven parameters, each with the driver name as
                ' the third key segment.
                CSVString = CSVString & Parameter & " - " & "Table Name"
                CSVList.Add(Parameter & ".Drivers.Database.Table Name")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Use Tag Value For Table Name"
                CSVList.Add(Parameter & ".Drivers.Database.Use Tag Value For Table Name")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Tag For Table Name"
                CSVList.Add(Parameter & ".Drivers.Database.Tag For Table Name")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Field Name"
                CSVList.Add(Parameter & ".Drivers.Database.Field Name")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Field Data Type"
                CSVList.Add(Parameter & ".Drivers.Database.Field Data Type")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Where String"
                CSVList.Add(Parameter & ".Drivers.Database.Where String")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Use Tag Value For Where String"
                CSVList.Add(Parameter & ".Drivers.Database.Use Tag Value For Where String")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Tag For Where String"
                CSVList.Add(Parameter & ".Drivers.Database.Tag For Where String")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Order By String"
                CSVList.Add(Parameter & ".Drivers.Database.Order By String")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Use Tag Value For Order By String"
                CSVList.Add(Parameter & ".Drivers.Database.Use Tag Value For Order By String")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Tag For Order By String"
                CSVList.Add(Parameter & ".Drivers.Database.Tag For Order By String")
                CSVString = CSVString & CSVDelimiter

                ' Modbus keys follow the four-part pattern, for example
                ' "HighAlarmLimit.Drivers.Modbus.Modbus Address".
                CSVString = CSVString & Parameter & " - " & "Modbus Memory Type"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Memory Type")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Device Address"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Device Address")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Data Type"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Data Type")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Address"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Address")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Bit Position"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Bit Position")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Number Of Words For String"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Number Of Words For String")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Max Words Per Packet"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Max Words Per Packet")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Max Bits Per Packet"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Max Bits Per Packet")
                CSVString = CSVString & CSVDelimiter

                ' The hyphen in "Little-Endian" is written literally in both caption and key. The
                ' "_x_" and "_y_" decoding applies only inside the UDI loop.
                CSVString = CSVString & Parameter & " - " & "Modbus Little-Endian"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Little-Endian")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Word Swap"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Word Swap")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Byte Swap"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Byte Swap")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Modbus Zero Based Addressing"
                CSVList.Add(Parameter & ".Drivers.Modbus.Modbus Zero Based Addressing")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "CANBus Block Number"
                CSVList.Add(Parameter & ".Drivers.CANBus.CANBus Block Number")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "CANBus Index"
                CSVList.Add(Parameter & ".Drivers.CANBus.CANBus Index")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "CANBus Block Type"
                CSVList.Add(Parameter & ".Drivers.CANBus.CANBus Block Type")
                CSVString = CSVString & CSVDelimiter

                ' AB keys use the short driver segment "AB", as in "Value.Drivers.AB.AB Address".
                CSVString = CSVString & Parameter & " - " & "AB Logix Data Type"
                CSVList.Add(Parameter & ".Drivers.AB.AB Logix Data Type")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "AB Address"
                CSVList.Add(Parameter & ".Drivers.AB.AB Address")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Siemens Address"
                CSVList.Add(Parameter & ".Drivers.Siemens.Siemens Address")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Siemens Data Type"
                CSVList.Add(Parameter & ".Drivers.Siemens.Siemens Data Type")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Siemens String Length"
                CSVList.Add(Parameter & ".Drivers.Siemens.Siemens String Length")
                CSVString = CSVString & CSVDelimiter

                ' "Array Length" exists only for "Value". It sits between the Siemens columns and
                ' "Kafka Topic".
                If Parameter = "Value" Then
                    CSVString = CSVString & Parameter & " - " & "Array Length"
                    ' Array Length sits directly under Drivers with no driver segment, giving the
                    ' three-part key "Value.Drivers.Array Length".
                    CSVList.Add(Parameter & ".Drivers.Array Length")
                    CSVString = CSVString & CSVDelimiter
                End If

                CSVString = CSVString & Parameter & " - " & "Kafka Topic"
                CSVList.Add(Parameter & ".Drivers.Kafka.Kafka Topic")
                CSVString = CSVString & CSVDelimiter

                ' The caption prefix "SpB" and the driver segment "SparkplugB" differ. A lookup by
                ' key must use "SparkplugB", as in "Value.Drivers.SparkplugB.SpB Client Group ID".
                CSVString = CSVString & Parameter & " - " & "SpB Client Group ID"
                CSVList.Add(Parameter & ".Drivers.SparkplugB.SpB Client Group ID")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "SpB Client Edge Node ID"
                CSVList.Add(Parameter & ".Drivers.SparkplugB.SpB Client Edge Node ID")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "SpB Client Device ID"
                CSVList.Add(Parameter & ".Drivers.SparkplugB.SpB Client Device ID")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "SpB Client Metric Name"
                CSVList.Add(Parameter & ".Drivers.SparkplugB.SpB Client Metric Name")
                CSVString = CSVString & CSVDelimiter

                ' All parameters get the Sparkplug B client columns, but only "Value" gets the
                ' host columns.
                If Parameter = "Value" Then
                    CSVString = CSVString & Parameter & " - " & "SpB Host Group ID"
                    CSVList.Add(Parameter & ".Drivers.SparkplugB.SpB Host Group ID")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "SpB Host Edge Node ID"
                    CSVList.Add(Parameter & ".Drivers.SparkplugB.SpB Host Edge Node ID")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "SpB Host Device ID"
                    CSVList.Add(Parameter & ".Drivers.SparkplugB.SpB Host Device ID")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "SpB Host Metric Name"
                    CSVList.Add(Parameter & ".Drivers.SparkplugB.SpB Host Metric Name")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' The MQTT and AWS groups, five and four columns, are written for all seven
                ' parameters.
                CSVString = CSVString & Parameter & " - " & "MQTT Topic"
                CSVList.Add(Parameter & ".Drivers.MQTT.MQTT Topic")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "MQTT QoS"
                CSVList.Add(Parameter & ".Drivers.MQTT.MQTT QoS")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "MQTT Topic Timeout"
                CSVList.Add(Parameter & ".Drivers.MQTT.MQTT Topic Timeout")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "MQTT Include TimeStamp"
                CSVList.Add(Parameter & ".Drivers.MQTT.MQTT Include TimeStamp")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "MQTT Include Quality"
                CSVList.Add(Parameter & ".Drivers.MQTT.MQTT Include Quality")
                CSVString = CSVString & CSVDelimiter

                ' The AWS keys use the driver segment "AWS" while their captions read "AWS IoT
                ' Gateway ...", for example key "Value.Drivers.AWS.AWS IoT Gateway Topic".
                CSVString = CSVString & Parameter & " - " & "AWS IoT Gateway Topic"
                CSVList.Add(Parameter & ".Drivers.AWS.AWS IoT Gateway Topic")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "AWS IoT Gateway Topic Timeout"
                CSVList.Add(Parameter & ".Drivers.AWS.AWS IoT Gateway Topic Timeout")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "AWS IoT Gateway Include TimeStamp"
                CSVList.Add(Parameter & ".Drivers.AWS.AWS IoT Gateway Include TimeStamp")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "AWS IoT Gateway Include Quality"
                CSVList.Add(Parameter & ".Drivers.AWS.AWS IoT Gateway Include Quality")
                CSVString = CSVString & CSVDelimiter

                ' All seven parameters share the ten OPCUA columns from OPCUA IdType through OPCUA
                ' Deadband.
                CSVString = CSVString & Parameter & " - " & "OPCUA IdType"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA IdType")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA NodeID"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA NodeID")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA Namespace"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Namespace")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA Register NodeID"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Register NodeID")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA Queue Size"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Queue Size")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA Discard Oldest"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Discard Oldest")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA Sampling Interval"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Sampling Interval")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA Data Change Trigger"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Data Change Trigger")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA Deadband Type"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Deadband Type")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "OPCUA Deadband"
                CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Deadband")
                CSVString = CSVString & CSVDelimiter

                ' "OPCUA Structure Conversion" is written only for "Value", after the deadband
                ' columns that all parameters share.
                If Parameter = "Value" Then
                    CSVString = CSVString & Parameter & " - " & "OPCUA Structure Conversion"
                    CSVList.Add(Parameter & ".Drivers.OPCUA.OPCUA Structure Conversion")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' The two Reset columns are "Value" only. They come before the alarm enable
                ' columns that only the limits have, so each parameter gets one set or the other
                ' at this point.
                If Parameter = "Value" Then
                    ' Reset Value and Reset Time Delay return to the Value category, with keys
                    ' "Value.Value.Reset Value" and "Value.Value.Reset Time Delay", even this far
                    ' down the block.
                    CSVString = CSVString & Parameter & " - " & "Reset Value"
                    CSVList.Add(Parameter & ".Value.Reset Value")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "Reset Time Delay"
                    CSVList.Add(Parameter & ".Value.Reset Time Delay")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' Alarm enable and latch columns are written for the six limits only. The daily
                ' and date range disable columns that follow are written for "Value" as well.
                If Parameter <> "Value" Then
                    ' Each limit gets these five Alarm keys, for instance
                    ' "HighAlarmLimit.Alarm.Latch Enable".
                    CSVString = CSVString & Parameter & " - Alarm Enable"
                    CSVList.Add(Parameter & ".Alarm.Alarm Enable")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Alarm Enable With Tag"
                    CSVList.Add(Parameter & ".Alarm.Alarm Enable With Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Alarm Enable Tag"
                    CSVList.Add(Parameter & ".Alarm.Alarm Enable Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Alarm Enable With Tag On False"
                    CSVList.Add(Parameter & ".Alarm.Alarm Enable With Tag On False")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Latch Enable"
                    CSVList.Add(Parameter & ".Alarm.Latch Enable")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' The eight daily and date-range columns are keyed under Alarm for all seven
                ' parameters. So "Value.Alarm.Daily Time Range Disable" exists even though "Value"
                ' has no alarm enable columns.
                CSVString = CSVString & Parameter & " - " & "Daily Time Range Disable"
                CSVList.Add(Parameter & ".Alarm.Daily Time Range Disable")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Daily Time Range Disable Start Hour"
                CSVList.Add(Parameter & ".Alarm.Daily Time Range Disable Start Hour")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Daily Time Range Disable Start Minute"
                CSVList.Add(Parameter & ".Alarm.Daily Time Range Disable Start Minute")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Daily Time Range Disable End Hour"
                CSVList.Add(Parameter & ".Alarm.Daily Time Range Disable End Hour")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Daily Time Range Disable End Minute"
                CSVList.Add(Parameter & ".Alarm.Daily Time Range Disable End Minute")
                CSVString = CSVString & CSVDelimiter

                ' Date Range Disable is followed by its Start and End, in the same flag-first
                ' layout as the daily group above.
                CSVString = CSVString & Parameter & " - " & "Date Range Disable"
                CSVList.Add(Parameter & ".Alarm.Date Range Disable")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Date Range Disable Start"
                CSVList.Add(Parameter & ".Alarm.Date Range Disable Start")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - " & "Date Range Disable End"
                CSVList.Add(Parameter & ".Alarm.Date Range Disable End")
                CSVString = CSVString & CSVDelimiter

                ' This block follows the daily and date-range columns and applies to the six
                ' limits. An analog limit gets five columns here: Log As Event, Alarm Priority,
                ' Alarm Group, one delay-or-sample column and Alarm Deadband. ROCAlarmLimit adds
                ' ROC Alarm Type for six, and DigitalAlarmLimit has four because it has no
                ' deadband.
                If Parameter <> "Value" Then
                    ' "ROC Alarm Type" comes before "Log As Event", so ROCAlarmLimit has one more
                    ' column in this block than the other analog limits.
                    If Parameter = "ROCAlarmLimit" Then
                        CSVString = CSVString & Parameter & " - " & "ROC Alarm Type"
                        CSVList.Add(Parameter & ".Alarm.ROC Alarm Type")
                        CSVString = CSVString & CSVDelimiter
                    End If

                    CSVString = CSVString & Parameter & " - Log As Event"
                    CSVList.Add(Parameter & ".Alarm.Log As Event")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "Alarm Priority"
                    CSVList.Add(Parameter & ".Alarm.Alarm Priority")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "Alarm Group"
                    CSVList.Add(Parameter & ".Alarm.Alarm Group")
                    CSVString = CSVString & CSVDelimiter

                    ' ROCAlarmLimit has "Sample Rate" at this position, and the other limits have
                    ' "Alarm Delay Time". The shared delimiter follows both, so the column count
                    ' per limit stays the same.
                    If Parameter = "ROCAlarmLimit" Then
                        CSVString = CSVString & Parameter & " - Sample Rate"
                        CSVList.Add(Parameter & ".Alarm.Sample Rate")
                    Else
                        CSVString = CSVString & Parameter & " - Alarm Delay Time"
                        CSVList.Add(Parameter & ".Alarm.Alarm Delay Time")
                    End If
                    ' This delimiter closes whichever caption the If above wrote. Moving it into
                    ' only one branch would merge two captions into one cell for the other branch
                    ' and shift every later caption against its key.
                    CSVString = CSVString & CSVDelimiter


                    ' DigitalAlarmLimit has no "Alarm Deadband". Every other limit gets it as the
                    ' last column of this alarm block.
                    If Parameter <> "DigitalAlarmLimit" Then
                        CSVString = CSVString & Parameter & " - Alarm Deadband"
                        CSVList.Add(Parameter & ".Alarm.Alarm Deadband")
                        CSVString = CSVString & CSVDelimiter
                    End If
                End If

                CSVString = CSVString & Parameter & " - " & "Calculation"
                CSVList.Add(Parameter & ".Calculation.Calculation")
                CSVString = CSVString & CSVDelimiter

                ' The JSON structure, Target and Alarm Ack columns exist only for "Value". All of
                ' them come before the Time On And Count block that every parameter gets.
                If Parameter = "Value" Then
                    ' The four JSON columns stay in the Value category, for example
                    ' "Value.Value.Keys And Tags".
                    CSVString = CSVString & Parameter & " - JSON Structure"
                    CSVList.Add(Parameter & ".Value.JSON Structure")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - JSON Structure From Tag"
                    CSVList.Add(Parameter & ".Value.JSON Structure From Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - JSON Structure Tag"
                    CSVList.Add(Parameter & ".Value.JSON Structure Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Keys And Tags"
                    CSVList.Add(Parameter & ".Value.Keys And Tags")
                    CSVString = CSVString & CSVDelimiter

                    ' The 15 Target columns, from Target Enable to Target Write Continuously
                    ' Frequency, all use the Target category.
                    CSVString = CSVString & Parameter & " - Target Enable"
                    CSVList.Add(Parameter & ".Target.Target Enable")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target Destination Type"
                    CSVList.Add(Parameter & ".Target.Target Destination Type")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target Tag"
                    CSVList.Add(Parameter & ".Target.Target Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target Azure IoT Driver Interface"
                    CSVList.Add(Parameter & ".Target.Target Azure IoT Driver Interface")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target MQTT Driver Interface"
                    CSVList.Add(Parameter & ".Target.Target MQTT Driver Interface")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target MQTT Topic"
                    CSVList.Add(Parameter & ".Target.Target MQTT Topic")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target MQTT QoS"
                    CSVList.Add(Parameter & ".Target.Target MQTT QoS")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target MQTT Include TimeStamp"
                    CSVList.Add(Parameter & ".Target.Target MQTT Include TimeStamp")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target MQTT Include Quality"
                    CSVList.Add(Parameter & ".Target.Target MQTT Include Quality")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target OPC Item"
                    CSVList.Add(Parameter & ".Target.Target OPC Item")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target OPC Access Path"
                    CSVList.Add(Parameter & ".Target.Target OPC Access Path")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target OPC Update Rate"
                    CSVList.Add(Parameter & ".Target.Target OPC Update Rate")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target Deadband"
                    CSVList.Add(Parameter & ".Target.Target Deadband")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target Write Continuously"
                    CSVList.Add(Parameter & ".Target.Target Write Continuously")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Target Write Continuously Frequency"
                    CSVList.Add(Parameter & ".Target.Target Write Continuously Frequency")
                    CSVString = CSVString & CSVDelimiter

                    ' The two Alarm Ack columns are keyed under Target, as in "Value.Target.Enable
                    ' Alarm Ack", not under Alarm.
                    CSVString = CSVString & Parameter & " - Enable Alarm Ack"
                    CSVList.Add(Parameter & ".Target.Enable Alarm Ack")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Alarm Ack Groups"
                    CSVList.Add(Parameter & ".Target.Alarm Ack Groups")
                    CSVString = CSVString & CSVDelimiter
                End If

                ' Every one of the seven parameters gets the Time On And Count columns.
                CSVString = CSVString & Parameter & " - Time On And Count Enable"
                ' The category "Time On And Count" contains spaces, so a key such as "Value.Time
                ' On And Count.Time On Units" has spaces inside its middle segment. The dots are
                ' the only separators this method puts between key segments.
                CSVList.Add(Parameter & ".Time On And Count.Time On And Count Enable")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - Time On And Count Current Day Reset Hour"
                CSVList.Add(Parameter & ".Time On And Count.Time On And Count Current Day Reset Hour")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - Time On And Count Current Day Reset Minute"
                CSVList.Add(Parameter & ".Time On And Count.Time On And Count Current Day Reset Minute")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - Time On Units"
                CSVList.Add(Parameter & ".Time On And Count.Time On Units")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - Time On And Count Period 1 Minutes"
                CSVList.Add(Parameter & ".Time On And Count.Time On And Count Period 1 Minutes")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - Time On And Count Period 2 Minutes"
                CSVList.Add(Parameter & ".Time On And Count.Time On And Count Period 2 Minutes")
                CSVString = CSVString & CSVDelimiter

                CSVString = CSVString & Parameter & " - Reset Time On And Count"
                CSVList.Add(Parameter & ".Time On And Count.Reset Time On And Count")
                CSVString = CSVString & CSVDelimiter

                ' This is the last column of a limit block. With no UDI names, the
                ' HighHighAlarmLimit, HighAlarmLimit, LowAlarmLimit, LowLowAlarmLimit and
                ' ROCAlarmLimit blocks hold 125 columns each and DigitalAlarmLimit holds 122. Each
                ' UDI name adds one column to every block.
                CSVString = CSVString & Parameter & " - Reset Time On And Count Tag"
                CSVList.Add(Parameter & ".Time On And Count.Reset Time On And Count Tag")
                CSVString = CSVString & CSVDelimiter

                ' The Total columns exist only for "Value" and close its block.
                If Parameter = "Value" Then
                    ' With these 15 Total columns, the "Value" block holds 199 columns when there
                    ' are no UDI names. With only "Value" in ParametersArray, the OEM flag off and
                    ' no groups, the text has 201 cells and the key array 201 entries, counting
                    ' "Tag" and "Last Column".
                    CSVString = CSVString & Parameter & " - Total Enable"
                    CSVList.Add(Parameter & ".Total.Total Enable")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Active"
                    CSVList.Add(Parameter & ".Total.Total Active")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Active By Tag"
                    CSVList.Add(Parameter & ".Total.Total Active By Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Active Tag"
                    CSVList.Add(Parameter & ".Total.Total Active Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Sample Rate"
                    CSVList.Add(Parameter & ".Total.Total Sample Rate")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Gain"
                    CSVList.Add(Parameter & ".Total.Total Gain")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Gain By Tag"
                    CSVList.Add(Parameter & ".Total.Total Gain By Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Gain Tag"
                    CSVList.Add(Parameter & ".Total.Total Gain Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Initial"
                    CSVList.Add(Parameter & ".Total.Total Initial")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Reset Daily"
                    CSVList.Add(Parameter & ".Total.Total Reset Daily")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Reset Monthly"
                    CSVList.Add(Parameter & ".Total.Total Reset Monthly")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Reset Hour"
                    CSVList.Add(Parameter & ".Total.Total Reset Hour")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - Total Reset Minute"
                    CSVList.Add(Parameter & ".Total.Total Reset Minute")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "Total Reset By Tag"
                    CSVList.Add(Parameter & ".Total.Total Reset By Tag")
                    CSVString = CSVString & CSVDelimiter

                    CSVString = CSVString & Parameter & " - " & "Total Reset Tag"
                    CSVList.Add(Parameter & ".Total.Total Reset Tag")
                    CSVString = CSVString & CSVDelimiter
                End If
            End If
        Next

        ' When OEM_ZALDETOR is set, eight iOPS columns follow the last parameter block. Their keys
        ' have no parameter prefix. Each one is followed by a delimiter, so "Last Column" still
        ' comes next.
        If OEM_ZALDETOR Then
            ' Each iOPS caption equals the second key segment, for example caption "iOPS Level"
            ' and key "iOPS.iOPS Level". The block adds eight cells to both results.
            CSVString = CSVString & "iOPS Equipment Type"
            CSVList.Add("iOPS.iOPS Equipment Type")
            CSVString = CSVString & CSVDelimiter

            CSVString = CSVString & "iOPS Building Number"
            CSVList.Add("iOPS.iOPS Building Number")
            CSVString = CSVString & CSVDelimiter

            ' The underscore in "iOPS Zone_Column" is kept literally in caption and key, since no
            ' decoding is applied outside the UDI loop.
            CSVString = CSVString & "iOPS Zone_Column"
            CSVList.Add("iOPS.iOPS Zone_Column")
            CSVString = CSVString & CSVDelimiter

            CSVString = CSVString & "iOPS Level"
            CSVList.Add("iOPS.iOPS Level")
            CSVString = CSVString & CSVDelimiter

            CSVString = CSVString & "iOPS ID"
            CSVList.Add("iOPS.iOPS ID")
            CSVString = CSVString & CSVDelimiter

            CSVString = CSVString & "iOPS Class"
            CSVList.Add("iOPS.iOPS Class")
            CSVString = CSVString & CSVDelimiter

            CSVString = CSVString & "iOPS Category"
            CSVList.Add("iOPS.iOPS Category")
            CSVString = CSVString & CSVDelimiter

            ' This is the last iOPS column. Its trailing delimiter is what separates it from "Last
            ' Column".
            CSVString = CSVString & "iOPS Manufacturer"
            CSVList.Add("iOPS.iOPS Manufacturer")
            CSVString = CSVString & CSVDelimiter
        End If

        ' "Last Column" is the only cell not followed by a delimiter, so the per-parameter block
        ' and the iOPS block end cleanly here. Anything added after this point must put its
        ' delimiter first, as the group loop does.
        CSVString = CSVString & "Last Column"
        ' Like "Tag", "Last Column" uses its caption as its key with no dots. It closes the tag
        ' columns in both results.
        CSVList.Add("Last Column")

        ' When this is False both results end at "Last Column". When it is True, the group columns
        ' follow in both, level by level.
        If IncludeGroupColumns Then


            ' One column per entry of GroupCSVProperties is added for each group level from 1 to
            ' MaxGroupDepth(). With a depth of 2 and three properties that is 6 extra columns,
            ' ordered level by level. If MaxGroupDepth() is below 1, no group columns are added.
            For TagLevel = 1 To MaxGroupDepth()

                ' Within a level, columns follow the order in which GroupCSVProperties enumerates.
                ' That order repeats for each level, so every level-1 column comes before any
                ' level-2 column.
                For Each NodeProperty As String In GroupCSVProperties

                    ' The delimiter goes before each group cell because "Last Column" has none
                    ' after it. This keeps the row free of a trailing delimiter, whether or not
                    ' group columns are included.
                    CSVString &= CSVDelimiter

                    ' The caption comes from GroupCSVColumnName for this level and property. The
                    ' key below is built here separately, so the two are tied only by sharing
                    ' TagLevel and NodeProperty.
                    CSVString &= GroupCSVColumnName(TagLevel, NodeProperty)

                    ' Group keys use "Tag Groups.G" plus the level number, for example "Tag
                    ' Groups.G2.<property>". The header text comes separately from
                    ' GroupCSVColumnName for the same level and property.
                    CSVList.Add("Tag Groups.G" & TagLevel.ToString & "." & NodeProperty)

                Next


            Next

        End If

        ' The header text is stored as a single String; callers read it from index 0.
        ReturnArray(0) = CSVString
        ' ToArray copies the keys into a String() at this point. Later changes to CSVList would
        ' not reach the returned array.
        ReturnArray(1) = CSVList.ToArray

        ' ReturnArray, the String from CSVString and the key array from ToArray are all created
        ' during this call. A caller can therefore hold the result without a later call changing
        ' it.
        Return ReturnArray

    End Function

End Class
