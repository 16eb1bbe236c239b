' Provides a stateless shared function that builds the header line of the security groups CSV
' export by joining a fixed, ordered list of column titles with the class-wide CSVDelimiter, so
' that header and data line up by position.
Partial Friend Class OASSecurity

    ''' <summary>
    ''' The header row of the security groups CSV export: one column a field, in the order the
    ''' export writes them, under the names the CSV import reads.
    ''' </summary>
    Friend Shared Function CSVSecurityHeaderString() As String
        ' String.Join puts CSVDelimiter only between neighbouring names, with nothing before the
        ' first, nothing after the last and no line ending, so a caller writing a line has to end
        ' it. The 127 names give 127 columns and 126 delimiters, from "Group Name" to "Last
        ' Column". No name contains a comma, quote or line break, and none is quoted. Each
        ' position must match the value at the same position in an exported row, so inserting,
        ' moving or renaming a name has to be matched in the row writer and in the import that
        ' reads these names.
        Return String.Join(CSVDelimiter, New String() { _
            "Group Name", "Enable All", "Start Runtime", "Stop Runtime", "Get System Status", "Browse OPC Servers", _
            "Get Network Node Names", "Kill License", "Update OAS Version", "Get Custom Object Names", _
            "Set Custom Object", "Get Custom Object", "Delete Custom Object", "Clear Custom Objects", "Browse Files", _
            "Add Tag Group", "Delete Tag Group", "Rename Tag Group", "Add Tag", "Delete Tag", "Delete All Tags", _
            "Get Tag Group Names", "Get Tag Names", "Set Tag Parameter", "Get Tag Parameter", _
            "Save Tag Configuration", "Load Tag Configuration", "Browse Tags Disable All", "Add Driver", _
            "Delete Driver", "Get Driver Names", "Set Driver Parameter", "Get Driver Parameter", _
            "Drivers Disable All", "Read Tags Disable All", "Write Tags Disable All", "Get Trend Point Tag Names", _
            "Get History Tag Names", "Trend RealTime Disable All", "Trend History Disable All", _
            "Get Data Logging Group Names", "Add Data Logging Group", "Delete Data Logging Group", _
            "Set Data Logging Parameter", "Get Data Logging Parameter", "Save Data Logging Configuration", _
            "Load Data Logging Configuration", "Get Alarm Group Names", "Add Alarms Programmatically", _
            "Delete Alarms", "Add Alarm Comments", "Edit Alarm Comments", "Alarm Ack Min Priority", _
            "Alarm Ack Max Priority", "Alarm Ack Groups Disable All", "Alarm RealTime Min Priority", _
            "Alarm RealTime Max Priority", "Alarm RealTime Groups Disable All", "Alarm History Min Priority", _
            "Alarm History Max Priority", "Alarm History Groups Disable All", "Get Alarm Logging Group Names", _
            "Add Alarm Logging Group", "Delete Alarm Logging Group", "Set Alarm Logging Parameter", _
            "Get Alarm Logging Parameter", "Save Alarm Logging Configuration", "Load Alarm Logging Configuration", _
            "Get Alarm Notification Group Names", "Add Alarm Notification Group", "Delete Alarm Notification Group", _
            "Set Alarm Notification Parameter", "Get Alarm Notification Parameter", _
            "Save Alarm Notification Configuration", "Load Alarm Notification Configuration", _
            "Dashboard Access Level", "Get Report Names", "Add Report", "Delete Report", "Set Report Parameter", _
            "Get Report Parameter", "Save Report Configuration", "Load Report Configuration", "Get Recipe Names", _
            "Add Recipe", "Delete Recipe", "Set Recipe Parameter", "Get Recipe Parameter", _
            "Save Recipe Configuration", "Load Recipe Configuration", "Get Data Route Group Names", _
            "Add Data Route Group", "Delete Data Route Group", "Set Data Route Parameter", _
            "Get Data Route Parameter", "Save Data Route Configuration", "Load Data Route Configuration", _
            "Get UDP Broadcast IP Addresses", "Add UDP Broadcast IP Address", "Delete UDP Broadcast IP Address", _
            "Set UDP Broadcast Parameters", "Get UDP Broadcast Parameters", "Save UDP Broadcast", _
            "Load UDP Broadcast", "Add Remote SCADA Host Servers", "Delete Remote SCADA Host Servers", _
            "Set Remote SCADA Host Servers", "Get Remote SCADA Host Servers", "Save Remote SCADA Host Servers", _
            "Load Remote SCADA Host Servers", "Get Security Group Names", "Add Security Group", _
            "Remove Security Group", "Set Security Parameter", "Get Security Parameter", "Get Security User Names", _
            "Add User", "Remove User", "Set User Parameter", "Get User Parameter", "Save Security", "Load Security", _
            "Set Options", "Get Options", "Save Options", "Load Options", "Last Column"})
    End Function

End Class
