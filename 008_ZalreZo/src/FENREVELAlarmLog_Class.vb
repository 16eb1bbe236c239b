' Imports alarm logging group settings from delimited text lines, one group per data row, creating
' any group that does not exist yet and then applying the row's values to it. The first line is
' read as a header: the separator is taken from the character right after the Logging Group Name
' cell, each known header name is mapped to its column number, and each column found also gets a
' slot in a pair of parallel arrays of property names and values. Every later line is split by a
' quote-aware character scanner, checked against the header's field count, converted column by
' column into the value array, and passed with the name array to
' SecureSetAlarmDB_Parameter_Values. Rejected rows are collected by row number, and the function
' returns a two-element array holding "Success" or "Error" and a message with the added and
' updated counts.
Partial Friend Class OASAlarmLog

    ''' <summary>
    ''' Takes every line of the import text, header first, and returns {status, message}. Groups are
    ''' created and updated row by row as the loop runs, so a run that ends with "Error" may still
    ''' have changed the groups of its accepted rows. The only case that returns before any group is
    ''' touched is a header without a Logging Group Name cell.
    ''' </summary>
    Private Shared Function localCSVImportAlarmDBsProcess(ByVal DBStrings() As String) As String()
        ' Dim Results(1) gives two elements: index 0 receives "Success" or "Error" and index 1
        ' receives the message text that the caller shows or logs.
        Dim Results(1) As String
        Dim ResultsGood As String = "? Alarm Logging Groups Imported Successfully"
        ' Holds the rejected row numbers as a comma-separated list, built by the three rejection
        ' paths below. If it is still empty after the loop, the final status is Success.
        Dim ResultsError As String = ""
        ' While this is empty, the next line is treated as the header. Once a non-empty first line
        ' is stored here, every later line takes the data-row branch.
        Dim HeaderRow As String = ""
        Dim Dataline As String
        Dim aryDataLine() As String
        Dim FieldName As String
        ' This is the header's cell count, and every data row must parse to exactly this many
        ' fields or it is rejected.
        Dim NumberOfFields As Integer
        ' Comma is used only when the header does not give another separator. See the detection
        ' just after the header is stored.
        Dim SeparatorChar As String = ","
        ' Counts groups created by this import and reported as "Added".
        Dim i As Integer = 0
        ' Set per row: True when this row created its group and False when the group already
        ' existed. It decides whether the row counts toward the updated total.
        Dim k As Boolean
        ' Counts rows that were applied to groups that already existed, reported as "Updated".
        Dim l As Integer = 0
        Dim n As Integer
        ' Incremented once for every data line, whether it is good or bad, so its current value is
        ' the 1-based row number counted from the line after the header. This is the number listed
        ' in the error message.
        Dim ErrorCount As Integer = 0
        Dim Name As String
        ' From here down, each ...Index variable holds the 0-based column number of a header cell
        ' in the file. It stays -1 when the header has no such column, and -1 is what every later
        ' "> -1" test keys on.
        Dim NameIndex As Integer = -1
        Dim NetworkNodesIndex As Integer = -1
        Dim IncludeActiveAlarmIndex As Integer = -1
        Dim IncludeNotActiveAlarmIndex As Integer = -1
        Dim IncludeActiveAckedAlarmIndex As Integer = -1
        Dim IncludeNotActiveAckedAlarmIndex As Integer = -1
        Dim IncludeSystemAlarmIndex As Integer = -1
        Dim IncludeOPCAlarmIndex As Integer = -1
        Dim IncludeTagClientAlarmIndex As Integer = -1
        Dim IncludeHighHighAlarmIndex As Integer = -1
        Dim IncludeHighAlarmIndex As Integer = -1
        Dim IncludeLowAlarmIndex As Integer = -1
        Dim IncludeLowLowAlarmIndex As Integer = -1
        Dim IncludeDigitalAlarmIndex As Integer = -1
        Dim IncludeROCAlarmIndex As Integer = -1
        Dim IncludeTagEventsIndex As Integer = -1
        Dim IncludeOperatorEventsIndex As Integer = -1
        Dim MinPriorityIndex As Integer = -1
        Dim MaxPriorityIndex As Integer = -1
        Dim AlarmGroupsIndex As Integer = -1
        Dim LoggingActiveIndex As Integer = -1
        Dim UseTagValueToActivateLoggingIndex As Integer = -1
        Dim TagForActivateLoggingIndex As Integer = -1
        Dim RemoveOldDataIndex As Integer = -1
        Dim RemoveOldDataDaysIndex As Integer = -1
        Dim WebHistoryTimeOffsetIndex As Integer = -1
        Dim LogToDBIndex As Integer = -1
        Dim DBProviderIndex As Integer = -1
        Dim DBServerNameIndex As Integer = -1
        Dim UseTagValueForDBServerNameIndex As Integer = -1
        Dim TagForDBServerNameIndex As Integer = -1
        Dim DatabaseNameIndex As Integer = -1
        Dim UseTagValueForDatabaseNameIndex As Integer = -1
        Dim TagForDatabaseNameIndex As Integer = -1
        Dim TableNameIndex As Integer = -1
        Dim UseTagValueForTableNameIndex As Integer = -1
        Dim TagForTableNameIndex As Integer = -1
        Dim UseWinNTAuthenticationIndex As Integer = -1
        Dim TrustServerCertificateIndex As Integer = -1
        Dim MySQLSSLModeIndex As Integer = -1
        Dim ConnectTimeoutIndex As Integer = -1
        Dim DBUserNameIndex As Integer = -1
        Dim DBPasswordIndex As Integer = -1
        Dim LogOneRecordPerAlarmIndex As Integer = -1
        Dim MongoDBSrvIndex As Integer = -1
        Dim EnableSSLIndex As Integer = -1
        Dim SSLCertificateIndex As Integer = -1
        Dim SSLKeyIndex As Integer = -1
        Dim DateTimeFieldHighResIndex As Integer = -1
        Dim LogToCSVIndex As Integer = -1
        Dim PathForCSVFileNameIndex As Integer = -1
        Dim UseTagValueToChangePathForCSVFileNameIndex As Integer = -1
        Dim TagForPathForCSVFileNameIndex As Integer = -1
        Dim CSVFileNameIndex As Integer = -1
        Dim UseTagValueToChangeCSVFileNameIndex As Integer = -1
        Dim TagForCSVFileNameIndex As Integer = -1
        Dim AppendDateToCSVFileNameIndex As Integer = -1
        Dim AppendHourToCSVFileNameIndex As Integer = -1
        Dim AppendMinuteToCSVFileNameIndex As Integer = -1
        Dim MongoDBPortIndex As Integer = -1
        Dim CassandraPortIndex As Integer = -1
        Dim PostgreSQLPortIndex As Integer = -1
        Dim SQLServerPortIndex As Integer = -1
        Dim OraclePortIndex As Integer = -1
        Dim OracleUseTNSNamesFileIndex As Integer = -1
        Dim OracleTNSNamesFolderIndex As Integer = -1
        Dim mySQLPortIndex As Integer = -1
        Dim MariaDBPortIndex As Integer = -1
        Dim InfluxDBPortIndex As Integer = -1
        Dim InfluxDBVersionIndex As Integer = -1
        Dim InfluxDBBucketIndex As Integer = -1
        Dim InfluxDBOrgIndex As Integer = -1
        Dim InfluxDBUrlIndex As Integer = -1
        Dim InfluxDBTokenIndex As Integer = -1
        Dim UrlIndex As Integer = -1
        Dim SecretKeyIndex As Integer = -1
        Dim ClusterIndex As Integer = -1
        Dim AccessKeyIndex As Integer = -1
        Dim AmazonRegionIndex As Integer = -1
        Dim RedshiftPortIndex As Integer = -1
        ' From here down, each variable without the Index suffix holds a slot number in
        ' lstFieldNames and lstFieldValues, or -1 when the column is absent. Slots are handed out
        ' in the fixed order of the assignment blocks below, not in the file's column order, so a
        ' setting's slot and its column number usually differ.
        Dim NameField As Integer = -1
        Dim NetworkNodes As Integer = -1
        Dim IncludeActiveAlarm As Integer = -1
        Dim IncludeNotActiveAlarm As Integer = -1
        Dim IncludeActiveAckedAlarm As Integer = -1
        Dim IncludeNotActiveAckedAlarm As Integer = -1
        Dim IncludeSystemAlarm As Integer = -1
        Dim IncludeOPCAlarm As Integer = -1
        Dim IncludeTagClientAlarm As Integer = -1
        Dim IncludeHighHighAlarm As Integer = -1
        Dim IncludeHighAlarm As Integer = -1
        Dim IncludeLowAlarm As Integer = -1
        Dim IncludeLowLowAlarm As Integer = -1
        Dim IncludeDigitalAlarm As Integer = -1
        Dim IncludeROCAlarm As Integer = -1
        Dim IncludeTagEvents As Integer = -1
        Dim IncludeOperatorEvents As Integer = -1
        Dim MinPriority As Integer = -1
        Dim MaxPriority As Integer = -1
        Dim AlarmGroups As Integer = -1
        Dim LoggingActive As Integer = -1
        Dim UseTagValueToActivateLogging As Integer = -1
        Dim TagForActivateLogging As Integer = -1
        Dim RemoveOldData As Integer = -1
        Dim RemoveOldDataDays As Integer = -1
        Dim WebHistoryTimeOffset As Integer = -1
        Dim LogToDB As Integer = -1
        Dim LogOneRecordPerAlarm As Integer = -1
        Dim MongoDBSrv As Integer = -1
        Dim EnableSSL As Integer = -1
        Dim SSLCertificate As Integer = -1
        Dim SSLKey As Integer = -1
        Dim DateTimeFieldHighRes As Integer = -1
        Dim DBProvider As Integer = -1
        Dim DBServerName As Integer = -1
        Dim UseTagValueForDBServerName As Integer = -1
        Dim TagForDBServerName As Integer = -1
        Dim DatabaseName As Integer = -1
        Dim UseTagValueForDatabaseName As Integer = -1
        Dim TagForDatabaseName As Integer = -1
        Dim TableName As Integer = -1
        Dim UseTagValueForTableName As Integer = -1
        Dim TagForTableName As Integer = -1
        Dim UseWinNTAuthentication As Integer = -1
        Dim TrustServerCertificate As Integer = -1
        Dim MySQLSSLMode As Integer = -1
        Dim ConnectTimeout As Integer = -1
        Dim DBUserName As Integer = -1
        Dim DBPassword As Integer = -1
        Dim LogToCSV As Integer = -1
        Dim PathForCSVFileName As Integer = -1
        Dim UseTagValueToChangePathForCSVFileName As Integer = -1
        Dim TagForPathForCSVFileName As Integer = -1
        Dim CSVFileName As Integer = -1
        Dim UseTagValueToChangeCSVFileName As Integer = -1
        Dim TagForCSVFileName As Integer = -1
        Dim AppendDateToCSVFileName As Integer = -1
        Dim AppendHourToCSVFileName As Integer = -1
        Dim AppendMinuteToCSVFileName As Integer = -1
        Dim MongoDBPort As Integer = -1
        Dim CassandraPort As Integer = -1
        Dim PostgreSQLPort As Integer = -1
        Dim SQLServerPort As Integer = -1
        Dim OraclePort As Integer = -1
        Dim OracleUseTNSNamesFile As Integer = -1
        Dim OracleTNSNamesFolder As Integer = -1
        Dim mySQLPort As Integer = -1
        Dim MariaDBPort As Integer = -1
        Dim InfluxDBPort As Integer = -1
        Dim InfluxDBVersion As Integer = -1
        Dim InfluxDBBucket As Integer = -1
        Dim InfluxDBOrg As Integer = -1
        Dim InfluxDBUrl As Integer = -1
        Dim InfluxDBToken As Integer = -1
        Dim Url As Integer = -1
        Dim SecretKey As Integer = -1
        Dim Cluster As Integer = -1
        Dim AccessKey As Integer = -1
        Dim AmazonRegion As Integer = -1
        Dim RedshiftPort As Integer = -1
        ' Holds the property names sent to SecureSetAlarmDB_Parameter_Values. Entry p names the
        ' value stored in lstFieldValues(p), so both arrays must stay the same length and order.
        Dim lstFieldNames As New List(Of String)
        ' Holds one value per slot and is reused for every data row. A row that reaches the Set
        ' call has written every slot, because each slot exists only when its column exists and
        ' every existing column is assigned, so no value from an earlier row is carried into the
        ' call.
        Dim lstFieldValues() As Object = {}
        ' Points to the next free slot; after the header pass it equals the number of recognized
        ' columns.
        Dim lstFieldNamesIndex As Integer = 0
        ' The loop needs at least two lines, a header and one data row. With zero lines or one
        ' line nothing is read, and the result is Success reporting 0 added and 0 updated.
        If DBStrings.GetLength(0) - 1 > 0 Then
            For Each Dataline In DBStrings
                'Calculate Header Data
                If HeaderRow = "" Then
                    ' The first line is always the header, and it is never imported as a group.
                    HeaderRow = Dataline
                    ' IndexOf returns the first occurrence, and -1 when the required column name
                    ' is missing. In that case the separator stays a comma and the name check
                    ' below stops the import.
                    Dim FirstHeaderNameIndex As Integer = HeaderRow.IndexOf("Logging Group Name")
                    ' 18 is the length of "Logging Group Name", so the character at that offset is
                    ' whatever directly follows the name. The length test keeps Substring inside
                    ' the string when the name is the last thing on the line.
                    If FirstHeaderNameIndex >= 0 AndAlso HeaderRow.Length > FirstHeaderNameIndex + 18 Then
                        ' Example: a header of "Logging Group Name;Log To DB" has ';' right after
                        ' the name, so ';' becomes the separator for the header and for every data
                        ' row.
                        SeparatorChar = HeaderRow.Substring(FirstHeaderNameIndex + 18, 1)
                    End If
                    ' The header is split with plain Split, not with the quote-aware scanner used
                    ' for data rows, so each header cell is matched as written. Only the
                    ' surrounding spaces are removed, by Trim below.
                    aryDataLine = Dataline.Split(SeparatorChar)
                    ' Every header cell counts here, including ones with unrecognized names. Data
                    ' rows must therefore carry those extra columns too.
                    NumberOfFields = aryDataLine.GetLength(0)
                    n = -1
                    ' n is the 0-based column number. Each cell is tested against every known
                    ' name, unrecognized names are ignored, and if a name appears twice, the later
                    ' column replaces the earlier one.
                    For Each FieldName In aryDataLine
                        n = n + 1
                        FieldName = FieldName.Trim
                        ' This is the only required column, and its absence is handled right after
                        ' this loop.
                        If FieldName = "Logging Group Name" Then
                            NameIndex = n
                        End If
                        If FieldName = "Network Nodes" Then
                            NetworkNodesIndex = n
                        End If
                        If FieldName = "Include Active Alarm" Then
                            IncludeActiveAlarmIndex = n
                        End If
                        If FieldName = "Include Not Active Alarm" Then
                            IncludeNotActiveAlarmIndex = n
                        End If
                        If FieldName = "Include Active Acked Alarm" Then
                            IncludeActiveAckedAlarmIndex = n
                        End If
                        If FieldName = "Include Not Active Acked Alarm" Then
                            IncludeNotActiveAckedAlarmIndex = n
                        End If
                        If FieldName = "Include System Alarm" Then
                            IncludeSystemAlarmIndex = n
                        End If
                        If FieldName = "Include OPC Alarm" Then
                            IncludeOPCAlarmIndex = n
                        End If
                        If FieldName = "Include Tag Client Alarm" Then
                            IncludeTagClientAlarmIndex = n
                        End If
                        If FieldName = "Include High High Alarm" Then
                            IncludeHighHighAlarmIndex = n
                        End If
                        If FieldName = "Include High Alarm" Then
                            IncludeHighAlarmIndex = n
                        End If
                        If FieldName = "Include Low Alarm" Then
                            IncludeLowAlarmIndex = n
                        End If
                        If FieldName = "Include Low Low Alarm" Then
                            IncludeLowLowAlarmIndex = n
                        End If
                        If FieldName = "Include Digital Alarm" Then
                            IncludeDigitalAlarmIndex = n
                        End If
                        If FieldName = "Include ROC Alarm" Then
                            IncludeROCAlarmIndex = n
                        End If
                        If FieldName = "Include Tag Events" Then
                            IncludeTagEventsIndex = n
                        End If
                        If FieldName = "Include Operator Events" Then
                            IncludeOperatorEventsIndex = n
                        End If
                        If FieldName = "Min Priority" Then
                            MinPriorityIndex = n
                        End If
                        If FieldName = "Max Priority" Then
                            MaxPriorityIndex = n
                        End If
                        If FieldName = "Alarm Groups" Then
                            AlarmGroupsIndex = n
                        End If
                        If FieldName = "Logging Active" Then
                            LoggingActiveIndex = n
                        End If
                        If FieldName = "Use Tag Value To Activate Logging" Then
                            UseTagValueToActivateLoggingIndex = n
                        End If
                        If FieldName = "Tag For Activate Logging" Then
                            TagForActivateLoggingIndex = n
                        End If
                        If FieldName = "Remove Old Data" Then
                            RemoveOldDataIndex = n
                        End If
                        If FieldName = "Remove Old Data Days" Then
                            RemoveOldDataDaysIndex = n
                        End If
                        If FieldName = "Web History Time Offset" Then
                            WebHistoryTimeOffsetIndex = n
                        End If
                        If FieldName = "Log To DB" Then
                            LogToDBIndex = n
                        End If
                        If FieldName = "DB Provider" Then
                            DBProviderIndex = n
                        End If
                        If FieldName = "DB Server Name" Then
                            DBServerNameIndex = n
                        End If
                        ' Two spellings of this header are accepted and map to the same setting.
                        If FieldName = "Use Tag Value For DB ServerName" Or FieldName = "Use Tag Value For DB Server Name" Then
                            UseTagValueForDBServerNameIndex = n
                        End If
                        If FieldName = "Tag For DB Server Name" Then
                            TagForDBServerNameIndex = n
                        End If
                        If FieldName = "Database Name" Then
                            DatabaseNameIndex = n
                        End If
                        If FieldName = "Use Tag Value For Database Name" Then
                            UseTagValueForDatabaseNameIndex = n
                        End If
                        If FieldName = "Tag For Database Name" Then
                            TagForDatabaseNameIndex = n
                        End If
                        If FieldName = "Table Name" Then
                            TableNameIndex = n
                        End If
                        If FieldName = "Use Tag Value For Table Name" Then
                            UseTagValueForTableNameIndex = n
                        End If
                        If FieldName = "Tag For Table Name" Then
                            TagForTableNameIndex = n
                        End If
                        If FieldName = "Use WinNT Authentication" Then
                            UseWinNTAuthenticationIndex = n
                        End If
                        If FieldName = "Trust Server Certificate" Then
                            TrustServerCertificateIndex = n
                        End If
                        If FieldName = "MySQL SSL Mode" Then
                            MySQLSSLModeIndex = n
                        End If
                        If FieldName = "Connect Timeout" Then
                            ConnectTimeoutIndex = n
                        End If
                        If FieldName = "DB User Name" Then
                            DBUserNameIndex = n
                        End If
                        If FieldName = "DB Password" Then
                            DBPasswordIndex = n
                        End If
                        If FieldName = "Log One Record Per Alarm" Then
                            LogOneRecordPerAlarmIndex = n
                        End If
                        If FieldName = "MongoDB Srv" Then
                            MongoDBSrvIndex = n
                        End If
                        If FieldName = "Enable SSL" Then
                            EnableSSLIndex = n
                        End If
                        If FieldName = "SSL Certificate" Then
                            SSLCertificateIndex = n
                        End If
                        If FieldName = "SSL Key" Then
                            SSLKeyIndex = n
                        End If
                        If FieldName = "Date Time Field High Res" Then
                            DateTimeFieldHighResIndex = n
                        End If
                        If FieldName = "Log To CSV" Then
                            LogToCSVIndex = n
                        End If
                        If FieldName = "Path For CSV File Name" Then
                            PathForCSVFileNameIndex = n
                        End If
                        If FieldName = "Use Tag Value To Change Path For CSV File Name" Then
                            UseTagValueToChangePathForCSVFileNameIndex = n
                        End If
                        If FieldName = "Tag For Path For CSV File Name" Then
                            TagForPathForCSVFileNameIndex = n
                        End If
                        If FieldName = "CSV File Name" Then
                            CSVFileNameIndex = n
                        End If
                        If FieldName = "Use Tag Value To Change CSV File Name" Then
                            UseTagValueToChangeCSVFileNameIndex = n
                        End If
                        If FieldName = "Tag For CSV File Name" Then
                            TagForCSVFileNameIndex = n
                        End If
                        If FieldName = "Append Date To CSV File Name" Then
                            AppendDateToCSVFileNameIndex = n
                        End If
                        If FieldName = "Append Hour To CSV File Name" Then
                            AppendHourToCSVFileNameIndex = n
                        End If
                        If FieldName = "Append Minute To CSV File Name" Then
                            AppendMinuteToCSVFileNameIndex = n
                        End If
                        If FieldName = "MongoDB Port" Then
                            MongoDBPortIndex = n
                        End If
                        If FieldName = "Cassandra Port" Then
                            CassandraPortIndex = n
                        End If
                        If FieldName = "PostgreSQL Port" Then
                            PostgreSQLPortIndex = n
                        End If
                        If FieldName = "SQL Server Port" Then
                            SQLServerPortIndex = n
                        End If
                        If FieldName = "Oracle Port" Then
                            OraclePortIndex = n
                        End If
                        If FieldName = "Oracle Use TNS Names File" Then
                            OracleUseTNSNamesFileIndex = n
                        End If
                        If FieldName = "Oracle TNS Names Folder" Then
                            OracleTNSNamesFolderIndex = n
                        End If
                        If FieldName = "mySQL Port" Then
                            mySQLPortIndex = n
                        End If
                        If FieldName = "MariaDB Port" Then
                            MariaDBPortIndex = n
                        End If
                        If FieldName = "InfluxDB Port" Then
                            InfluxDBPortIndex = n
                        End If
                        If FieldName = "InfluxDB Version" Then
                            InfluxDBVersionIndex = n
                        End If
                        If FieldName = "InfluxDB Bucket" Then
                            InfluxDBBucketIndex = n
                        End If
                        If FieldName = "InfluxDB Org" Then
                            InfluxDBOrgIndex = n
                        End If
                        If FieldName = "InfluxDB Url" Then
                            InfluxDBUrlIndex = n
                        End If
                        If FieldName = "InfluxDB Token" Then
                            InfluxDBTokenIndex = n
                        End If
                        ' "Url", "Secret Key", "Cluster", "Access Key" and "Amazon Region" are
                        ' matched exactly as these short names. A file that prefixes them
                        ' differently will not fill these settings.
                        If FieldName = "Url" Then
                            UrlIndex = n
                        End If
                        If FieldName = "Secret Key" Then
                            SecretKeyIndex = n
                        End If
                        If FieldName = "Cluster" Then
                            ClusterIndex = n
                        End If
                        If FieldName = "Access Key" Then
                            AccessKeyIndex = n
                        End If
                        If FieldName = "Amazon Region" Then
                            AmazonRegionIndex = n
                        End If
                        If FieldName = "Redshift Port" Then
                            RedshiftPortIndex = n
                        End If
                    Next
                    ' Returning here leaves every group untouched, because no data row has been
                    ' read yet.
                    If NameIndex < 0 Then
                        Results(0) = "Error"
                        Results(1) = "No Logging Groups were imported.  Logging Group Name column is required"
                        Return Results
                    End If

                    ' NameIndex is already known to be at least 0 here, so Name always takes slot
                    ' 0. ReDim without Preserve is harmless in these blocks because no value is
                    ' stored until the data rows, and after each block the array is exactly one
                    ' element longer than the slots handed out before it.
                    If NameIndex > -1 Then
                        lstFieldNames.Add("Name")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        NameField = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If

                    ' Example: header columns "Logging Group Name,Max Priority,Network Nodes" give
                    ' NameIndex 0, MaxPriorityIndex 1 and NetworkNodesIndex 2. The slots come out
                    ' as Name 0, NetworkNodes 1 and MaxPriority 2, and lstFieldNames becomes
                    ' {"Name","NetworkNodes","MaxPriority"}.
                    If NetworkNodesIndex > -1 Then
                        lstFieldNames.Add("NetworkNodes")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        NetworkNodes = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' The include flags each get their own slot only when their column exists, so
                    ' a file can update a subset of flags and leave the others out of the Set call
                    ' entirely.
                    If IncludeActiveAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeActiveAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeActiveAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeNotActiveAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeNotActiveAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeNotActiveAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeActiveAckedAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeActiveAckedAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeActiveAckedAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeNotActiveAckedAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeNotActiveAckedAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeNotActiveAckedAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeSystemAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeSystemAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeSystemAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeOPCAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeOPCAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeOPCAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeTagClientAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeTagClientAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeTagClientAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeHighHighAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeHighHighAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeHighHighAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeHighAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeHighAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeHighAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeLowAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeLowAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeLowAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeLowLowAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeLowLowAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeLowLowAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeDigitalAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeDigitalAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeDigitalAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeROCAlarmIndex > -1 Then
                        lstFieldNames.Add("IncludeROCAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeROCAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeTagEventsIndex > -1 Then
                        lstFieldNames.Add("IncludeTagEvents")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeTagEvents = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If IncludeOperatorEventsIndex > -1 Then
                        lstFieldNames.Add("IncludeOperatorEvents")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        IncludeOperatorEvents = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' Min Priority and Max Priority slots are later filled with Int32 values, not
                    ' text, so a bad number in either column rejects the whole row.
                    If MinPriorityIndex > -1 Then
                        lstFieldNames.Add("MinPriority")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        MinPriority = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If MaxPriorityIndex > -1 Then
                        lstFieldNames.Add("MaxPriority")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        MaxPriority = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' The Alarm Groups slot receives a string array per row, not a single string.
                    If AlarmGroupsIndex > -1 Then
                        lstFieldNames.Add("AlarmGroups")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        AlarmGroups = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If LoggingActiveIndex > -1 Then
                        lstFieldNames.Add("LoggingActive")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        LoggingActive = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If UseTagValueToActivateLoggingIndex > -1 Then
                        lstFieldNames.Add("UseTagValueToActivateLogging")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        UseTagValueToActivateLogging = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If TagForActivateLoggingIndex > -1 Then
                        lstFieldNames.Add("TagForActivateLogging")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        TagForActivateLogging = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If RemoveOldDataIndex > -1 Then
                        lstFieldNames.Add("RemoveOldData")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        RemoveOldData = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If RemoveOldDataDaysIndex > -1 Then
                        lstFieldNames.Add("RemoveOldDataDays")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        RemoveOldDataDays = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If WebHistoryTimeOffsetIndex > -1 Then
                        lstFieldNames.Add("WebHistoryTimeOffset")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        WebHistoryTimeOffset = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' Log To DB and the connection columns that follow are independent slots. Any
                    ' of them may be present without the others, and only the present ones are
                    ' sent.
                    If LogToDBIndex > -1 Then
                        lstFieldNames.Add("LogToDB")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        LogToDB = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If DBProviderIndex > -1 Then
                        lstFieldNames.Add("DBProvider")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        DBProvider = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If DBServerNameIndex > -1 Then
                        lstFieldNames.Add("DBServerName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        DBServerName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If UseTagValueForDBServerNameIndex > -1 Then
                        lstFieldNames.Add("UseTagValueForDBServerName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        UseTagValueForDBServerName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If TagForDBServerNameIndex > -1 Then
                        lstFieldNames.Add("TagForDBServerName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        TagForDBServerName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If DatabaseNameIndex > -1 Then
                        lstFieldNames.Add("DatabaseName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        DatabaseName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If UseTagValueForDatabaseNameIndex > -1 Then
                        lstFieldNames.Add("UseTagValueForDatabaseName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        UseTagValueForDatabaseName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If TagForDatabaseNameIndex > -1 Then
                        lstFieldNames.Add("TagForDatabaseName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        TagForDatabaseName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If TableNameIndex > -1 Then
                        lstFieldNames.Add("TableName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        TableName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If UseTagValueForTableNameIndex > -1 Then
                        lstFieldNames.Add("UseTagValueForTableName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        UseTagValueForTableName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If TagForTableNameIndex > -1 Then
                        lstFieldNames.Add("TagForTableName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        TagForTableName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If UseWinNTAuthenticationIndex > -1 Then
                        lstFieldNames.Add("UseWinNTAuthentication")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        UseWinNTAuthentication = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If TrustServerCertificateIndex > -1 Then
                        lstFieldNames.Add("TrustServerCertificate")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        TrustServerCertificate = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If MySQLSSLModeIndex > -1 Then
                        lstFieldNames.Add("MySQLSSLMode")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        MySQLSSLMode = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If ConnectTimeoutIndex > -1 Then
                        lstFieldNames.Add("ConnectTimeout")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        ConnectTimeout = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If DBUserNameIndex > -1 Then
                        lstFieldNames.Add("DBUserName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        DBUserName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' This slot is created whenever the column exists. A blank cell in a row still
                    ' fills the slot, with the group's current password instead of an empty
                    ' string.
                    If DBPasswordIndex > -1 Then
                        lstFieldNames.Add("DBPassword")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        DBPassword = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If LogOneRecordPerAlarmIndex > -1 Then
                        lstFieldNames.Add("LogOneRecordPerAlarm")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        LogOneRecordPerAlarm = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If MongoDBSrvIndex > -1 Then
                        lstFieldNames.Add("MongoDBSrv")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        MongoDBSrv = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If EnableSSLIndex > -1 Then
                        lstFieldNames.Add("EnableSSL")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        EnableSSL = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If SSLCertificateIndex > -1 Then
                        lstFieldNames.Add("SSLCertificate")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        SSLCertificate = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If SSLKeyIndex > -1 Then
                        lstFieldNames.Add("SSLKey")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        SSLKey = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If DateTimeFieldHighResIndex > -1 Then
                        lstFieldNames.Add("DateTimeFieldHighRes")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        DateTimeFieldHighRes = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' The CSV output settings follow the same pattern; each one present in the
                    ' header is passed as the text read from the row.
                    If LogToCSVIndex > -1 Then
                        lstFieldNames.Add("LogToCSV")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        LogToCSV = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If PathForCSVFileNameIndex > -1 Then
                        lstFieldNames.Add("PathForCSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        PathForCSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If UseTagValueToChangePathForCSVFileNameIndex > -1 Then
                        lstFieldNames.Add("UseTagValueToChangePathForCSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        UseTagValueToChangePathForCSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If TagForPathForCSVFileNameIndex > -1 Then
                        lstFieldNames.Add("TagForPathForCSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        TagForPathForCSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If CSVFileNameIndex > -1 Then
                        lstFieldNames.Add("CSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        CSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If UseTagValueToChangeCSVFileNameIndex > -1 Then
                        lstFieldNames.Add("UseTagValueToChangeCSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        UseTagValueToChangeCSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If TagForCSVFileNameIndex > -1 Then
                        lstFieldNames.Add("TagForCSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        TagForCSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If AppendDateToCSVFileNameIndex > -1 Then
                        lstFieldNames.Add("AppendDateToCSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        AppendDateToCSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If AppendHourToCSVFileNameIndex > -1 Then
                        lstFieldNames.Add("AppendHourToCSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        AppendHourToCSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If AppendMinuteToCSVFileNameIndex > -1 Then
                        lstFieldNames.Add("AppendMinuteToCSVFileName")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        AppendMinuteToCSVFileName = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' Every port slot is filled with an Int32, so a present but blank port column
                    ' rejects every row that leaves it blank.
                    If MongoDBPortIndex > -1 Then
                        lstFieldNames.Add("MongoDBPort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        MongoDBPort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If CassandraPortIndex > -1 Then
                        lstFieldNames.Add("CassandraPort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        CassandraPort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If PostgreSQLPortIndex > -1 Then
                        lstFieldNames.Add("PostgreSQLPort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        PostgreSQLPort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If SQLServerPortIndex > -1 Then
                        lstFieldNames.Add("SQLServerPort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        SQLServerPort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If OraclePortIndex > -1 Then
                        lstFieldNames.Add("OraclePort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        OraclePort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If OracleUseTNSNamesFileIndex > -1 Then
                        lstFieldNames.Add("OracleUseTNSNamesFile")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        OracleUseTNSNamesFile = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If OracleTNSNamesFolderIndex > -1 Then
                        lstFieldNames.Add("OracleTNSNamesFolder")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        OracleTNSNamesFolder = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If mySQLPortIndex > -1 Then
                        lstFieldNames.Add("mySQLPort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        mySQLPort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If MariaDBPortIndex > -1 Then
                        lstFieldNames.Add("MariaDBPort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        MariaDBPort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If InfluxDBPortIndex > -1 Then
                        lstFieldNames.Add("InfluxDBPort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        InfluxDBPort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If InfluxDBVersionIndex > -1 Then
                        lstFieldNames.Add("InfluxDBVersion")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        InfluxDBVersion = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If InfluxDBBucketIndex > -1 Then
                        lstFieldNames.Add("InfluxDBBucket")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        InfluxDBBucket = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If InfluxDBOrgIndex > -1 Then
                        lstFieldNames.Add("InfluxDBOrg")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        InfluxDBOrg = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If InfluxDBUrlIndex > -1 Then
                        lstFieldNames.Add("InfluxDBUrl")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        InfluxDBUrl = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' The InfluxDB Token slot follows the same blank-keeps-current rule as DB
                    ' Password, applied in the data-row branch.
                    If InfluxDBTokenIndex > -1 Then
                        lstFieldNames.Add("InfluxDBToken")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        InfluxDBToken = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If UrlIndex > -1 Then
                        lstFieldNames.Add("Url")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        Url = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If SecretKeyIndex > -1 Then
                        lstFieldNames.Add("SecretKey")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        SecretKey = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If ClusterIndex > -1 Then
                        lstFieldNames.Add("Cluster")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        Cluster = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If AccessKeyIndex > -1 Then
                        lstFieldNames.Add("AccessKey")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        AccessKey = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    If AmazonRegionIndex > -1 Then
                        lstFieldNames.Add("AmazonRegion")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        AmazonRegion = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                    ' After this last block, lstFieldNamesIndex equals the number of recognized
                    ' columns and lstFieldValues has exactly that many elements. Both stay fixed
                    ' for all data rows.
                    If RedshiftPortIndex > -1 Then
                        lstFieldNames.Add("RedshiftPort")
                        ReDim lstFieldValues(lstFieldNamesIndex)
                        RedshiftPort = lstFieldNamesIndex
                        lstFieldNamesIndex += 1
                    End If
                Else
                    ' The scanner below walks the line one character at a time, building the
                    ' current field in TempString and appending each finished field to
                    ' aryDataLine.
                    Dim NumberOfCurrentCSVLineCharacters As Integer
                    Dim CurrentCSVLineCharacterIndex As Integer
                    Dim CurrentCompareIndex As Integer
                    Dim TempString As String = ""
                    ' ControlChars.Quote is the double quote character, the only encapsulation
                    ' mark recognized here.
                    Dim Quotemark As Char = ControlChars.Quote
                    Dim IncludeNextCharacter As Boolean
                    ' Counts the quote marks seen inside a quoted field, including the opening
                    ' one, so that an even count can signal the closing quote.
                    Dim QuotemarkCounter As Integer
                    ' Each row starts with an empty array that grows by one element for each
                    ' finished field, through ReDim Preserve.
                    aryDataLine = New String(-1) {}
                    NumberOfCurrentCSVLineCharacters = Dataline.Length
                    ' An empty line skips the scan and keeps zero fields. The count check below
                    ' then rejects it, and it still uses up a row number.
                    If NumberOfCurrentCSVLineCharacters > 0 Then
                        ' The loop counter is moved forward inside the quoted-field branch. VB's
                        ' Next then continues from the moved value, which is how characters
                        ' already consumed are skipped.
                        For CurrentCSVLineCharacterIndex = 0 To NumberOfCurrentCSVLineCharacters - 1

                            ' Separators are compared as one-character strings because
                            ' SeparatorChar is a String. The quote-aware branch is entered only
                            ' right after a separator, so the first field of a line is handled by
                            ' the per-character rules further down.
                            If CStr(Dataline.Chars(CurrentCSVLineCharacterIndex)) = SeparatorChar Then
                                ' so we have a SeparatorChar character

                                'Prepare a new resized array
                                ReDim Preserve aryDataLine(aryDataLine.GetLength(0))
                                'Assign the previous Temp string into the last array index
                                aryDataLine(aryDataLine.GetLength(0) - 1) = TempString.Trim
                                ' Clear TempString 
                                TempString = ""

                                'If the next character is a Quotemark, the following field is encapsulated
                                If CurrentCSVLineCharacterIndex + 2 < NumberOfCurrentCSVLineCharacters AndAlso Dataline.Chars(CurrentCSVLineCharacterIndex + 1) = Quotemark Then
                                    ' Increment CurrentCSVLineCharacterIndex to avoid reading the quotemark again.
                                    CurrentCSVLineCharacterIndex = CurrentCSVLineCharacterIndex + 2
                                    ' The counter starts at 1 for the opening quote and each later
                                    ' quote adds one. The opening test above needs a character
                                    ' after the quote, so a quote that is the line's last
                                    ' character is not treated as opening.
                                    QuotemarkCounter = 1
                                    ' Set after the first quote of a doubled pair, so that the
                                    ' second quote of the pair is skipped. Example: the field
                                    ' "a""b" followed by a separator yields a"b, and its closing
                                    ' quote brings the count to 4, which is even, and ends the
                                    ' field.
                                    IncludeNextCharacter = False
                                    ' Look for encapsulation quotemark
                                    For CurrentCompareIndex = CurrentCSVLineCharacterIndex To NumberOfCurrentCSVLineCharacters - 1
                                        'Lets have a counter for the quotemark, because the CSV standard
                                        'allows the inclusion of Quotemark chars by replacing them with two quotemark chars,
                                        'Hence, being the end of an encapsulated field with the SeparatorChar char certainly means that is end
                                        If (Dataline.Chars(CurrentCompareIndex) = Quotemark) Then
                                            'Then add one to the counter
                                            QuotemarkCounter = QuotemarkCounter + 1
                                            'If its the last char, then is the End of the Field, and
                                            'The end of an Encapsulated field data
                                            If CurrentCompareIndex = NumberOfCurrentCSVLineCharacters - 1 Then
                                                'A new resized array
                                                ReDim Preserve aryDataLine(aryDataLine.GetLength(0))
                                                'Now TempString goes into the last position of the array
                                                aryDataLine(aryDataLine.GetLength(0) - 1) = TempString.Trim
                                                ' Cleared so that the final append after the outer
                                                ' loop does not store this field a second time.
                                                TempString = ""
                                                'CurrentCSVLineCharacterIndex goes to the end of the field
                                                CurrentCSVLineCharacterIndex = CurrentCompareIndex
                                                ' With the outer counter at the last index, the
                                                ' outer loop ends after this, and the line is
                                                ' complete.
                                                Exit For
                                                'Else, if it's the end of the Field data, it will be followed by the SeparatorChar character
                                            ElseIf (CStr(Dataline.Chars(CurrentCompareIndex + 1)) = SeparatorChar) And QuotemarkCounter Mod 2 = 0 Then
                                                ' Points at the closing quote. The outer Next moves
                                                ' to the separator, whose branch stores TempString
                                                ' as this field and checks whether the next field
                                                ' is quoted.
                                                CurrentCSVLineCharacterIndex = CurrentCompareIndex
                                                ' Only a quote followed by the separator with an
                                                ' even count closes the field. A separator reached
                                                ' inside the quotes is kept as ordinary data, so "x,
                                                ' y" stays one field.
                                                Exit For
                                            End If
                                        End If
                                        'Lets read the possibility that the Field data contains two Quotemark Chars (the ""), but they do not 
                                        ' signify the end of the encapsulation, as the standard says. But we have to differentiate the two.
                                        If IncludeNextCharacter Then
                                            ' we only read one extra character, ""
                                            IncludeNextCharacter = False
                                        Else
                                            ' Put the next char into tempstring
                                            TempString = TempString + CStr(Dataline.Chars(CurrentCompareIndex))
                                            'Detect if we have a quotemark that should be included in the data 
                                            If Dataline.Chars(CurrentCompareIndex) = Quotemark AndAlso Dataline.Chars(CurrentCompareIndex + 1) = Quotemark Then
                                                ' The AndAlso guard is enough here, because a quote
                                                ' at the last index has already exited the loop
                                                ' above, so CurrentCompareIndex + 1 is always inside
                                                ' the line.
                                                IncludeNextCharacter = True
                                            End If
                                        End If
                                    Next
                                    ' This If handles the case where the field data ends without the ending Quotemark
                                    If CurrentCompareIndex >= NumberOfCurrentCSVLineCharacters - 1 Then
                                        ' This is reached when the scan ran past the end without a
                                        ' closing quote, since VB leaves the For variable one past
                                        ' the last index, or when it stopped on the final
                                        ' character. The outer loop then ends, and any remaining
                                        ' text in TempString is stored by the final append.
                                        CurrentCSVLineCharacterIndex = NumberOfCurrentCSVLineCharacters - 1
                                    End If
                                End If
                                ' CurrentCSVLineCharacterIndex is within the limits of the Dataline CSVLine, then it means that one of the
                                ' Ending Quotemarks could be an Encapsulation Quotemark. The question remains if the current is encapsulated with the quotemark
                                ' For this we will consider the following and previous characters. If any one of those is a SeparatorChar,then
                                ' the quotemark will be detected as an Encapsulation Quotemark
                            ElseIf CurrentCSVLineCharacterIndex > 0 And CurrentCSVLineCharacterIndex < NumberOfCurrentCSVLineCharacters - 1 Then
                                ' In the middle of the line, a quote is dropped only when a
                                ' separator sits directly before or after it. Other characters are
                                ' kept, including quotes inside unquoted text such as ab"c. This
                                ' is how a quoted first field loses its closing quote.
                                If Not ((Dataline.Chars(CurrentCSVLineCharacterIndex - 1) = SeparatorChar Or Dataline.Chars(CurrentCSVLineCharacterIndex + 1) = SeparatorChar) And Dataline.Chars(CurrentCSVLineCharacterIndex) = Quotemark) Then
                                    ' Fields are trimmed only when stored, so spaces inside a
                                    ' field survive here, and only the leading and trailing spaces
                                    ' are removed later.
                                    TempString = TempString + CStr(Dataline.Chars(CurrentCSVLineCharacterIndex))
                                End If
                            Else
                                'Its just a regular character
                                If Dataline.Chars(CurrentCSVLineCharacterIndex) <> Quotemark Then
                                    ' This branch sees only the first and last characters of the
                                    ' line when they are not separators, and it drops them only
                                    ' when they are quote marks. This is how a quoted first field
                                    ' loses its opening quote.
                                    TempString = TempString + CStr(Dataline.Chars(CurrentCSVLineCharacterIndex))
                                End If
                            End If
                        Next
                        ' Add the remaining tempstring
                        If TempString.Length > 0 OrElse CStr(Dataline.Chars(NumberOfCurrentCSVLineCharacters - 1)) = SeparatorChar Then
                            'A new resized array
                            ReDim Preserve aryDataLine(aryDataLine.GetLength(0))
                            'Now TempString goes into the last position of the array
                            aryDataLine(aryDataLine.GetLength(0) - 1) = TempString.Trim
                            ' Fields are stored trimmed, so a quoted value loses its leading and
                            ' trailing spaces as well.
                            TempString = ""
                        End If
                    End If

                    'Validations first
                    Dim aryAlarmGroups() As String
                    Dim aryNetworkNodes() As String
                    ' Import data, this row, is in 'aryDataLine'
                    Dim NumberOfDataLineFields As Integer = aryDataLine.GetLength(0)
                    ' Counted before any check, so every data line, whether good, empty or
                    ' rejected, advances the row number. Example: in a file with a header and four
                    ' rows, a bad third data row is reported as 3.
                    ErrorCount += 1
                    ' Rows with a different field count are rejected before any lookup, so they
                    ' never create a group. Passing this check also guarantees that every column
                    ' number used below lies inside aryDataLine. A line that ends in the separator
                    ' adds an empty field for its last cell.
                    If NumberOfDataLineFields <> NumberOfFields Then
                        ' The first rejected row is written alone, and later ones are joined with
                        ' ", ", giving a list such as "2, 5".
                        If ResultsError = "" Then
                            ResultsError += ErrorCount.ToString
                        Else
                            ResultsError = ResultsError + ", " + ErrorCount.ToString
                        End If
                        ' Jumping to SkipArray skips the group lookup and every value assignment
                        ' for this row, so no group is created or changed.
                        GoTo SkipArray
                    End If

                    ' The name comes from the quote-aware split and has already been trimmed. It
                    ' is both the lookup key and the value sent for the Name slot.
                    Name = aryDataLine(NameIndex)
                    Dim _currentAlarmDB As ClassAlarmDB = Nothing
                    ' Reset for every row, so that only a group created by this row counts as
                    ' added.
                    k = False
                    Try
                        ' A lookup that throws is treated the same as a lookup that finds nothing,
                        ' so either way the code goes on to the add step.
                        _currentAlarmDB = AlarmDBs.GetDB(Name)
                    Catch ex As Exception
                        _currentAlarmDB = Nothing
                    End Try
                    ' Only a name that is missing is added, with no other settings, and the row's
                    ' values are applied later through the Set call. A name repeated later in the
                    ' file finds the group created by its first row, so that row counts as
                    ' updated.
                    If _currentAlarmDB Is Nothing Then
                        ' We add the DB ONLY if not already added, and only with name
                        SecureAddAlarmDB("", "", Name, True, True)
                        ' The lookup is repeated rather than relying on the add call, and only a
                        ' group that can actually be found afterwards is counted as added. This
                        ' lookup is outside the Try above, so an exception thrown here is not
                        ' caught by this function.
                        _currentAlarmDB = AlarmDBs.GetDB(Name)
                        If _currentAlarmDB IsNot Nothing Then
                            ' The group is counted as added before any of its values are
                            ' converted, so a group created for a row that is later rejected is
                            ' still included in the "Added" total.
                            i += 1
                            k = True
                        End If
                    End If
                    ' The group could not be found even after the add step, so the row is
                    ' rejected, since there is no group to read current secrets from or to update.
                    If _currentAlarmDB Is Nothing Then
                        If ResultsError = "" Then
                            ResultsError += ErrorCount.ToString
                        Else
                            ResultsError = ResultsError + ", " + ErrorCount.ToString
                        End If
                        GoTo SkipArray
                    End If

                    ' Every conversion for the row happens inside this Try. Any failure jumps to
                    ' the Catch before the Set call, so a rejected row sends nothing, whatever
                    ' slots it had already filled.
                    Try
                    If NameField > -1 Then
                        ' The stored value is the same trimmed name used for the lookup above.
                        lstFieldValues(NameField) = aryDataLine(NameIndex)
                    End If
                    If NetworkNodes > -1 Then
                        ' The cell is split on ';' into a string array, so "N1;N2" becomes
                        ' {"N1","N2"}, and a blank cell becomes a one-element array holding "".
                        ' When the file itself uses ';' as its separator, a value with several
                        ' nodes must be quoted, or its parts become separate fields and the row
                        ' fails the count check.
                        aryNetworkNodes = aryDataLine(NetworkNodesIndex).Split(";")
                        lstFieldValues(NetworkNodes) = aryNetworkNodes
                    End If
                    If IncludeActiveAlarm > -1 Then
                        ' The include flags are passed as the trimmed text from the cell. No
                        ' Boolean conversion happens in this function.
                        lstFieldValues(IncludeActiveAlarm) = aryDataLine(IncludeActiveAlarmIndex)
                    End If
                    If IncludeNotActiveAlarm > -1 Then
                        lstFieldValues(IncludeNotActiveAlarm) = aryDataLine(IncludeNotActiveAlarmIndex)
                    End If
                    If IncludeActiveAckedAlarm > -1 Then
                        lstFieldValues(IncludeActiveAckedAlarm) = aryDataLine(IncludeActiveAckedAlarmIndex)
                    End If
                    If IncludeNotActiveAckedAlarm > -1 Then
                        lstFieldValues(IncludeNotActiveAckedAlarm) = aryDataLine(IncludeNotActiveAckedAlarmIndex)
                    End If
                    If IncludeSystemAlarm > -1 Then
                        lstFieldValues(IncludeSystemAlarm) = aryDataLine(IncludeSystemAlarmIndex)
                    End If
                    If IncludeOPCAlarm > -1 Then
                        lstFieldValues(IncludeOPCAlarm) = aryDataLine(IncludeOPCAlarmIndex)
                    End If
                    If IncludeTagClientAlarm > -1 Then
                        lstFieldValues(IncludeTagClientAlarm) = aryDataLine(IncludeTagClientAlarmIndex)
                    End If
                    If IncludeHighHighAlarm > -1 Then
                        lstFieldValues(IncludeHighHighAlarm) = aryDataLine(IncludeHighHighAlarmIndex)
                    End If
                    If IncludeHighAlarm > -1 Then
                        lstFieldValues(IncludeHighAlarm) = aryDataLine(IncludeHighAlarmIndex)
                    End If
                    If IncludeLowAlarm > -1 Then
                        lstFieldValues(IncludeLowAlarm) = aryDataLine(IncludeLowAlarmIndex)
                    End If
                    If IncludeLowLowAlarm > -1 Then
                        lstFieldValues(IncludeLowLowAlarm) = aryDataLine(IncludeLowLowAlarmIndex)
                    End If
                    If IncludeDigitalAlarm > -1 Then
                        lstFieldValues(IncludeDigitalAlarm) = aryDataLine(IncludeDigitalAlarmIndex)
                    End If
                    If IncludeROCAlarm > -1 Then
                        lstFieldValues(IncludeROCAlarm) = aryDataLine(IncludeROCAlarmIndex)
                    End If
                    If IncludeTagEvents > -1 Then
                        lstFieldValues(IncludeTagEvents) = aryDataLine(IncludeTagEventsIndex)
                    End If
                    If IncludeOperatorEvents > -1 Then
                        lstFieldValues(IncludeOperatorEvents) = aryDataLine(IncludeOperatorEventsIndex)
                    End If
                    If MinPriority > -1 Then
                        ' Convert.ToInt32 throws FormatException for blank or non-numeric text and
                        ' OverflowException outside the Int32 range. The Catch after the last
                        ' column reports the row as rejected and the next row is processed. This function
                        ' does not undo earlier rows or a group created for this row. The same
                        ' holds for every Convert.ToInt32 column below.
                        lstFieldValues(MinPriority) = Convert.ToInt32(aryDataLine(MinPriorityIndex))
                    End If
                    If MaxPriority > -1 Then
                        ' Converted on its own, in the same way as Min Priority; this function
                        ' does not compare the two values.
                        lstFieldValues(MaxPriority) = Convert.ToInt32(aryDataLine(MaxPriorityIndex))
                    End If
                    If AlarmGroups > -1 Then
                        ' A blank cell becomes an empty array rather than an array holding one
                        ' empty string, which is what Split would give. Network Nodes does not get
                        ' this treatment.
                        If aryDataLine(AlarmGroupsIndex) = "" Then
                            Dim e() As String = {}
                            lstFieldValues(AlarmGroups) = e
                        Else
                            ' Example: "G1;G2;G3" becomes {"G1","G2","G3"}; the names are not
                            ' trimmed after the split.
                            aryAlarmGroups = aryDataLine(AlarmGroupsIndex).Split(";")
                            lstFieldValues(AlarmGroups) = aryAlarmGroups
                        End If
                    End If
                    If LoggingActive > -1 Then
                        ' Passed as text, like the other on/off settings in this row.
                        lstFieldValues(LoggingActive) = aryDataLine(LoggingActiveIndex)
                    End If
                    If UseTagValueToActivateLogging > -1 Then
                        lstFieldValues(UseTagValueToActivateLogging) = aryDataLine(UseTagValueToActivateLoggingIndex)
                    End If
                    If TagForActivateLogging > -1 Then
                        lstFieldValues(TagForActivateLogging) = aryDataLine(TagForActivateLoggingIndex)
                    End If
                    If RemoveOldData > -1 Then
                        lstFieldValues(RemoveOldData) = aryDataLine(RemoveOldDataIndex)
                    End If
                    If RemoveOldDataDays > -1 Then
                        ' Must be a whole number. Convert.ToInt32 also accepts a leading sign, so
                        ' "-1" passes through as -1.
                        lstFieldValues(RemoveOldDataDays) = Convert.ToInt32(aryDataLine(RemoveOldDataDaysIndex))
                    End If
                    If WebHistoryTimeOffset > -1 Then
                        ' Converted to an integer, in the same way as Remove Old Data Days. A
                        ' value such as "-5" becomes -5, and blank text rejects the row.
                        lstFieldValues(WebHistoryTimeOffset) = Convert.ToInt32(aryDataLine(WebHistoryTimeOffsetIndex))
                    End If
                    If LogToDB > -1 Then
                        lstFieldValues(LogToDB) = aryDataLine(LogToDBIndex)
                    End If
                    If DBProvider > -1 Then
                        ' The provider is passed as the raw text, and this function does not check
                        ' it against the port or connection columns that are present.
                        lstFieldValues(DBProvider) = aryDataLine(DBProviderIndex)
                    End If
                    If DBServerName > -1 Then
                        lstFieldValues(DBServerName) = aryDataLine(DBServerNameIndex)
                    End If
                    If UseTagValueForDBServerName > -1 Then
                        lstFieldValues(UseTagValueForDBServerName) = aryDataLine(UseTagValueForDBServerNameIndex)
                    End If
                    If TagForDBServerName > -1 Then
                        lstFieldValues(TagForDBServerName) = aryDataLine(TagForDBServerNameIndex)
                    End If
                    If DatabaseName > -1 Then
                        lstFieldValues(DatabaseName) = aryDataLine(DatabaseNameIndex)
                    End If
                    If UseTagValueForDatabaseName > -1 Then
                        lstFieldValues(UseTagValueForDatabaseName) = aryDataLine(UseTagValueForDatabaseNameIndex)
                    End If
                    If TagForDatabaseName > -1 Then
                        lstFieldValues(TagForDatabaseName) = aryDataLine(TagForDatabaseNameIndex)
                    End If
                    If TableName > -1 Then
                        lstFieldValues(TableName) = aryDataLine(TableNameIndex)
                    End If
                    If UseTagValueForTableName > -1 Then
                        lstFieldValues(UseTagValueForTableName) = aryDataLine(UseTagValueForTableNameIndex)
                    End If
                    If TagForTableName > -1 Then
                        lstFieldValues(TagForTableName) = aryDataLine(TagForTableNameIndex)
                    End If
                    If UseWinNTAuthentication > -1 Then
                        lstFieldValues(UseWinNTAuthentication) = aryDataLine(UseWinNTAuthenticationIndex)
                    End If
                    If TrustServerCertificate > -1 Then
                        lstFieldValues(TrustServerCertificate) = aryDataLine(TrustServerCertificateIndex)
                    End If
                    If MySQLSSLMode > -1 Then
                        lstFieldValues(MySQLSSLMode) = aryDataLine(MySQLSSLModeIndex)
                    End If
                    If ConnectTimeout > -1 Then
                        ' Unlike the port columns, the timeout is passed as text, so a blank cell
                        ' does not reject the row here.
                        lstFieldValues(ConnectTimeout) = aryDataLine(ConnectTimeoutIndex)
                    End If
                    If DBUserName > -1 Then
                        lstFieldValues(DBUserName) = aryDataLine(DBUserNameIndex)
                    End If
                    If DBPassword > -1 Then
                        ' If there is no Datalog content, then we leave it with the pre-existing value
                        If (aryDataLine(DBPasswordIndex) = "") Then
                            ' For a group that was just created for this row, the current value is
                            ' whatever the new group holds.
                            lstFieldValues(DBPassword) = _currentAlarmDB.DBPassword
                        Else
                            ' A non-blank cell replaces the stored password with the cell text
                            ' exactly as read.
                            lstFieldValues(DBPassword) = aryDataLine(DBPasswordIndex)
                        End If
                    End If
                    If LogOneRecordPerAlarm > -1 Then
                        lstFieldValues(LogOneRecordPerAlarm) = aryDataLine(LogOneRecordPerAlarmIndex)
                    End If
                    If MongoDBSrv > -1 Then
                        ' Passed as text, like the SSL settings that follow; certificate and key
                        ' cells are sent as read.
                        lstFieldValues(MongoDBSrv) = aryDataLine(MongoDBSrvIndex)
                    End If
                    If EnableSSL > -1 Then
                        lstFieldValues(EnableSSL) = aryDataLine(EnableSSLIndex)
                    End If
                    If SSLCertificate > -1 Then
                        lstFieldValues(SSLCertificate) = aryDataLine(SSLCertificateIndex)
                    End If
                    If SSLKey > -1 Then
                        lstFieldValues(SSLKey) = aryDataLine(SSLKeyIndex)
                    End If
                    If DateTimeFieldHighRes > -1 Then
                        lstFieldValues(DateTimeFieldHighRes) = aryDataLine(DateTimeFieldHighResIndex)
                    End If
                    If LogToCSV > -1 Then
                        lstFieldValues(LogToCSV) = aryDataLine(LogToCSVIndex)
                    End If
                    If PathForCSVFileName > -1 Then
                        ' The path and file name cells are sent as read. Only the surrounding
                        ' spaces are removed, through the trim in the scanner.
                        lstFieldValues(PathForCSVFileName) = aryDataLine(PathForCSVFileNameIndex)
                    End If
                    If UseTagValueToChangePathForCSVFileName > -1 Then
                        lstFieldValues(UseTagValueToChangePathForCSVFileName) = aryDataLine(UseTagValueToChangePathForCSVFileNameIndex)
                    End If
                    If TagForPathForCSVFileName > -1 Then
                        lstFieldValues(TagForPathForCSVFileName) = aryDataLine(TagForPathForCSVFileNameIndex)
                    End If
                    If CSVFileName > -1 Then
                        lstFieldValues(CSVFileName) = aryDataLine(CSVFileNameIndex)
                    End If
                    If UseTagValueToChangeCSVFileName > -1 Then
                        lstFieldValues(UseTagValueToChangeCSVFileName) = aryDataLine(UseTagValueToChangeCSVFileNameIndex)
                    End If
                    If TagForCSVFileName > -1 Then
                        lstFieldValues(TagForCSVFileName) = aryDataLine(TagForCSVFileNameIndex)
                    End If
                    If AppendDateToCSVFileName > -1 Then
                        lstFieldValues(AppendDateToCSVFileName) = aryDataLine(AppendDateToCSVFileNameIndex)
                    End If
                    If AppendHourToCSVFileName > -1 Then
                        lstFieldValues(AppendHourToCSVFileName) = aryDataLine(AppendHourToCSVFileNameIndex)
                    End If
                    If AppendMinuteToCSVFileName > -1 Then
                        lstFieldValues(AppendMinuteToCSVFileName) = aryDataLine(AppendMinuteToCSVFileNameIndex)
                    End If
                    If MongoDBPort > -1 Then
                        ' Ports must be whole numbers, for the reasons given at Min Priority. A
                        ' blank port cell rejects the row.
                        lstFieldValues(MongoDBPort) = Convert.ToInt32(aryDataLine(MongoDBPortIndex))
                    End If
                    If CassandraPort > -1 Then
                        lstFieldValues(CassandraPort) = Convert.ToInt32(aryDataLine(CassandraPortIndex))
                    End If
                    If PostgreSQLPort > -1 Then
                        lstFieldValues(PostgreSQLPort) = Convert.ToInt32(aryDataLine(PostgreSQLPortIndex))
                    End If
                    If SQLServerPort > -1 Then
                        lstFieldValues(SQLServerPort) = Convert.ToInt32(aryDataLine(SQLServerPortIndex))
                    End If
                    If OraclePort > -1 Then
                        lstFieldValues(OraclePort) = Convert.ToInt32(aryDataLine(OraclePortIndex))
                    End If
                    If OracleUseTNSNamesFile > -1 Then
                        ' Passed as text, while the Oracle port above is converted to an integer.
                        lstFieldValues(OracleUseTNSNamesFile) = aryDataLine(OracleUseTNSNamesFileIndex)
                    End If
                    If OracleTNSNamesFolder > -1 Then
                        lstFieldValues(OracleTNSNamesFolder) = aryDataLine(OracleTNSNamesFolderIndex)
                    End If
                    If mySQLPort > -1 Then
                        lstFieldValues(mySQLPort) = Convert.ToInt32(aryDataLine(mySQLPortIndex))
                    End If
                    If MariaDBPort > -1 Then
                        lstFieldValues(MariaDBPort) = Convert.ToInt32(aryDataLine(MariaDBPortIndex))
                    End If
                    If InfluxDBPort > -1 Then
                        lstFieldValues(InfluxDBPort) = Convert.ToInt32(aryDataLine(InfluxDBPortIndex))
                    End If
                    If InfluxDBVersion > -1 Then
                        ' Passed as text, not converted like the InfluxDB port.
                        lstFieldValues(InfluxDBVersion) = aryDataLine(InfluxDBVersionIndex)
                    End If
                    If InfluxDBBucket > -1 Then
                        lstFieldValues(InfluxDBBucket) = aryDataLine(InfluxDBBucketIndex)
                    End If
                    If InfluxDBOrg > -1 Then
                        lstFieldValues(InfluxDBOrg) = aryDataLine(InfluxDBOrgIndex)
                    End If
                    If InfluxDBUrl > -1 Then
                        lstFieldValues(InfluxDBUrl) = aryDataLine(InfluxDBUrlIndex)
                    End If
                    If InfluxDBToken > -1 Then
                        ' If there is no Datalog content, then we leave it with the pre-existing value
                        If (aryDataLine(InfluxDBTokenIndex) = "") Then
                            lstFieldValues(InfluxDBToken) = _currentAlarmDB.InfluxDBToken
                        Else
                            lstFieldValues(InfluxDBToken) = aryDataLine(InfluxDBTokenIndex)
                        End If
                    End If
                    If Url > -1 Then
                        ' Blank cells here are sent as blank, because only DB Password, InfluxDB
                        ' Token and Secret Key keep the current value.
                        lstFieldValues(Url) = aryDataLine(UrlIndex)
                    End If
                    If SecretKey > -1 Then
                        ' If there is no Datalog content, then we leave it with the pre-existing value
                        If (aryDataLine(SecretKeyIndex) = "") Then
                            ' The same rule applies as for DB Password: a blank cell keeps the
                            ' group's current secret key.
                            lstFieldValues(SecretKey) = _currentAlarmDB.SecretKey
                        Else
                            lstFieldValues(SecretKey) = aryDataLine(SecretKeyIndex)
                        End If
                    End If
                    If Cluster > -1 Then
                        lstFieldValues(Cluster) = aryDataLine(ClusterIndex)
                    End If
                    If AccessKey > -1 Then
                        ' A blank Access Key cell is sent as an empty string, unlike the Secret
                        ' Key cell just above.
                        lstFieldValues(AccessKey) = aryDataLine(AccessKeyIndex)
                    End If
                    If AmazonRegion > -1 Then
                        lstFieldValues(AmazonRegion) = aryDataLine(AmazonRegionIndex)
                    End If
                    If RedshiftPort > -1 Then
                        ' This is the last conversion in the row. If it succeeds, every slot in
                        ' lstFieldValues holds this row's value.
                        lstFieldValues(RedshiftPort) = Convert.ToInt32(aryDataLine(RedshiftPortIndex))
                    End If
                    Catch ex As Exception
                        ' The row number is recorded in the same way as for a count mismatch or a
                        ' missing group, so the message cannot show which of the three caused the
                        ' rejection.
                        If ResultsError = "" Then
                            ResultsError += ErrorCount.ToString
                        Else
                            ResultsError = ResultsError + ", " + ErrorCount.ToString
                        End If
                        GoTo SkipArray
                    End Try

                    ' This call is reached only by a row that passed all three checks. The same
                    ' name and value arrays are reused every row, with the names fixed by the
                    ' header and the values refreshed above. The call is outside the Try, so an
                    ' exception thrown here is not caught by this function.
                    SecureSetAlarmDB_Parameter_Values("", "", lstFieldNames.ToArray, lstFieldValues, Name, 1, True, True)
                    ' A row whose group already existed is counted as updated once the Set call
                    ' returns, while newly created groups were already counted in i.
                    If k = False Then
                        l += 1
                    End If

' Target of the three rejection jumps. Control falls through to the next line of the file.
SkipArray:
                End If
            Next
        End If
        ' We finished
        ResultsGood = (i.ToString + " Alarm Logging Groups Added " + vbCrLf + l.ToString + " Alarm Logging Groups Updated")
        ' The status depends only on rejected rows. The added and updated counts appear in both
        ' outcomes.
        If ResultsError = "" Then
            Results(0) = "Success"
            Results(1) = ResultsGood
            Return Results
        Else
            Results(0) = "Error"
            ' Example: with rows 3 and 5 rejected, 2 added and 1 updated, the message reads
            ' "Errors in Rows:3, 5", then a line break, then the two count lines.
            Results(1) = ("Errors in Rows:" + ResultsError + vbCrLf + ResultsGood)
            Return Results
        End If
    End Function

End Class
