' Turns an array of delimited text lines into logging-group settings. The first element is read as
' a header: the separator is the character right after "Logging Group Name", each known header
' text fixes a column position (the Col variables), and each found column adds one parameter name
' to CSVColumnsdas and one slot to CSVValues (the Val variables). Every later element is split by
' a hand-written parser that honours quoted fields, checked against the header's field count, and
' matched to a group by name, with SecureAddDB adding the group when it is missing. Its cells are
' converted into CSVValues and sent in one SecureSetDB_Parameter_Values call with the override
' set. Failed rows are listed by number, and the added and updated counts make up the returned
' message.
Partial Friend Class OASDataLog

    ''' <summary>
    ''' Imports logging groups from separator-delimited text. The first element of DBStrings is the
    ''' header, and each later element is one data row. Rows are applied one at a time as they are
    ''' read, so a failing row never undoes groups added or updated by earlier rows. Returns two
    ''' strings: the status ("Success" or "Error") and the message.
    ''' </summary>
    Private Shared Function localCSVImportDBsProcess(ByVal DBStrings() As String) As String()

        ' Index 0 holds the status and index 1 the message.
        Dim Result(1) As String
        Dim ReturnMessage As String = "? Logging Groups Imported Successfully"
        ' This holds the failing row numbers joined by ", ". Empty means every data row was
        ' applied.
        Dim ErrorMessage As String = ""
        Dim DBString As String = ""
        ' ColumnNamesString serves only the header pass. It is the loop variable, trimmed in place
        ' and then compared with every known header text.
        Dim ColumnNamesString As String
        Dim ColumnNames() As String
        ' Example: the header "Logging Group Name,Logging Rate,Notes" sets this to 3. Each data
        ' row must then split into three fields, even though the Notes column is never read.
        Dim ColumnCount As Integer = 0
        ' CommaDelimitedRow is emptied at the start of each data row and grown one field at a
        ' time, so fields from one row never mix into the next. Its length is what gets compared
        ' with ColumnCount, and every Col index reads from it.
        Dim CommaDelimitedRow() As String
        Dim CommaDelimitedRowCount As Integer
        ' CSVColumn collects the characters of the field being read. It is cleared after each
        ' field is stored and at the start of each data row, and what gets stored is always its
        ' trimmed text.
        Dim CSVColumn As String
        ' This is the trimmed text of the Logging Group Name cell. It is used to find or add the
        ' group and is also passed as the group name to the set call.
        Dim NewLogGroupName As String
        ' NewDB is the group the current row applies to, either found by name or just added. It
        ' decides whether the row can be applied at all, and it supplies the stored DBPassword,
        ' InfluxDBToken and SecretKey when those cells are blank.
        Dim NewDB As ClassDB
        ' DBAdded is True only when this row created the group. It decides whether a successful
        ' row raises AddedCount or UpdatedCount, and only one of them is ever raised for a row.
        Dim DBAdded As Boolean
        ' AddedCount rises as soon as the add makes the group findable, before any cell is
        ' converted. A new group on a row that then fails its port conversion is therefore counted
        ' as added and also listed among the failed rows. Example: a single such row gives "Errors
        ' in Rows:1" followed by 1 added and 0 updated.
        Dim AddedCount As Integer = 0
        Dim UpdatedCount As Integer = 0
        ' Data rows are numbered from 1; the header is not counted.
        Dim RowCounter As Integer = 0
        ' This is the zero-based position of the header being examined. It advances for every
        ' split piece, matched or not, so it lines up with field positions in the data rows.
        Dim CommaDelimitedIndex As Integer
        ' This is the default separator, replaced by the character found right after the Logging
        ' Group Name header.
        Dim CSVSeparatorChar As String = ","

        ' This is declared once but fully set for each row that has the Time Of Day column, either
        ' from the parsed parts or as midnight, so no value carries over from an earlier row.
        Dim TimeOfDaySpan As System.TimeSpan
        Dim TimeParts() As String
        ' These are reset to 0 before every parse. A value with fewer parts than the previous row,
        ' such as "7" after "6:30:15", therefore gets 0 minutes and 0 seconds instead of
        ' leftovers.
        Dim TimeHours, TimeMinutes, TimeSeconds As Integer

        'Column positions in the CSV file
        Dim LogGroupNameCol As Integer = -1
        ' A negative position means the header was not found. Every later check tests > -1.
        Dim LogTypeCol As Integer = -1
        ' Once set, each Col value is a zero-based position in the split header. Accepted rows
        ' have exactly ColumnCount fields, so it is also a valid index into CommaDelimitedRow for
        ' every accepted row.
        Dim LogRateCol As Integer = -1
        Dim UseTagLogRateCol As Integer = -1
        Dim TagLogRateCol As Integer = -1
        Dim SnapshotTimeCol As Integer = -1
        Dim DeviceReadCol As Integer = -1
        Dim LoggingActiveCol As Integer = -1
        Dim UseTagActivateCol As Integer = -1
        Dim TagActivateCol As Integer = -1
        Dim TagEventDrivenCol As Integer = -1
        Dim DateTimeFieldCol As Integer = -1
        Dim DateTimeHighResCol As Integer = -1
        Dim WithTimeZoneCol As Integer = -1
        Dim LogWithTimeZoneCol As Integer = -1
        Dim ToUTCCol As Integer = -1
        Dim ToLocalTimeCol As Integer = -1
        Dim DateFormatCol As Integer = -1
        Dim TimeFormatCol As Integer = -1
        Dim IncludeTimeFieldCol As Integer = -1
        Dim TimeFieldNameCol As Integer = -1
        Dim UseMilliFieldCol As Integer = -1
        Dim MilliFieldNameCol As Integer = -1
        Dim UseMicroFieldCol As Integer = -1
        Dim MicroFieldNameCol As Integer = -1
        Dim UseNanoFieldCol As Integer = -1
        Dim NanoFieldNameCol As Integer = -1
        Dim ChangeTagFieldCol As Integer = -1
        Dim ChangeValueFieldCol As Integer = -1
        Dim ChangeValueTypeCol As Integer = -1
        Dim ChangeValueLengthCol As Integer = -1
        Dim ChangeDeadbandCol As Integer = -1
        Dim IncrementTimeCol As Integer = -1
        Dim NoTimeStampCheckCol As Integer = -1
        Dim NoBufferNullsCol As Integer = -1
        Dim NoBufferOnErrorCol As Integer = -1
        Dim WriteImmediatelyCol As Integer = -1
        Dim NoBufferOnIndexFailCol As Integer = -1
        Dim WriteSingleAfterFailCol As Integer = -1
        Dim StoredProcedureCol As Integer = -1
        Dim UseAppLockCol As Integer = -1
        Dim WithTableLockCol As Integer = -1
        Dim WithFireEventsCol As Integer = -1
        Dim BatchSizeCol As Integer = -1
        Dim BulkCopyTimeoutCol As Integer = -1
        Dim InsertTimeoutCol As Integer = -1
        Dim RetriesCol As Integer = -1
        Dim ReconnectTimeCol As Integer = -1
        Dim RetryWaitTimeCol As Integer = -1
        Dim BulkWriteRecordsCol As Integer = -1
        Dim OffsetHoursCol As Integer = -1
        Dim PrimaryIndexCol As Integer = -1
        Dim KeepItemsOnScanCol As Integer = -1
        Dim NoInitialValuesCol As Integer = -1
        Dim NoNullValuesCol As Integer = -1
        Dim OnlyOneRecordCol As Integer = -1
        Dim TimeOfDayCol As Integer = -1
        Dim PreviousDayCol As Integer = -1
        Dim RemoveOldDataCol As Integer = -1
        Dim RemoveOldDataDaysCol As Integer = -1
        Dim RemoveOldCSVCol As Integer = -1
        Dim RemoveOldCSVDaysCol As Integer = -1
        Dim LogToDBCol As Integer = -1
        Dim DBProviderCol As Integer = -1
        Dim DBServerCol As Integer = -1
        Dim UseTagDBServerCol As Integer = -1
        Dim TagDBServerCol As Integer = -1
        Dim DatabaseNameCol As Integer = -1
        Dim UseTagDatabaseCol As Integer = -1
        Dim TagDatabaseCol As Integer = -1
        Dim TableNameCol As Integer = -1
        Dim UseTagTableCol As Integer = -1
        Dim TagTableCol As Integer = -1
        Dim WinNTAuthCol As Integer = -1
        Dim TrustCertificateCol As Integer = -1
        Dim MySQLSSLModeCol As Integer = -1
        Dim ConnectTimeoutCol As Integer = -1
        Dim DBUserNameCol As Integer = -1
        Dim DBPasswordCol As Integer = -1
        ' Any negative start value marks the column as absent, so -2 behaves the same as -1 in
        ' every check.
        Dim LogToCSVCol As Integer = -2
        Dim AppendYearCol As Integer = -1
        Dim AppendMonthCol As Integer = -1
        Dim AppendDayCol As Integer = -1
        Dim AppendDateCol As Integer = -1
        Dim AppendHourCol As Integer = -1
        Dim AppendMinuteCol As Integer = -1
        Dim CSVHeaderCol As Integer = -1
        Dim CSVExtensionCol As Integer = -1
        Dim OverwriteCSVCol As Integer = -1
        Dim TrueAs1Col As Integer = -1
        Dim CSVPathCol As Integer = -1
        Dim UseTagCSVPathCol As Integer = -1
        Dim TagCSVPathCol As Integer = -1
        Dim CSVFileNameCol As Integer = -1
        Dim UseTagCSVFileCol As Integer = -1
        Dim TagCSVFileCol As Integer = -1
        Dim SeparatorCol As Integer = -1
        Dim UseTagConfirmCol As Integer = -1
        Dim TagConfirmCol As Integer = -1
        Dim UseTagErrorsCol As Integer = -1
        Dim TagErrorsCol As Integer = -1
        Dim UseDateAndTimeCol As Integer = -1
        Dim UpdateWithQueryCol As Integer = -1
        Dim InsertIfNoneCol As Integer = -1
        Dim QueryStringCol As Integer = -1
        Dim UseTagQueryCol As Integer = -1
        Dim TagQueryCol As Integer = -1
        Dim CreateTableCol As Integer = -1
        Dim DigitalLogTypeCol As Integer = -1
        Dim ConfirmOnBufferCol As Integer = -1
        Dim ParallelCol As Integer = -1
        Dim MongoDBPortCol As Integer = -1
        Dim CassandraPortCol As Integer = -1
        Dim PostgreSQLPortCol As Integer = -1
        Dim SQLServerPortCol As Integer = -1
        Dim OraclePortCol As Integer = -1
        Dim OracleTNSFileCol As Integer = -1
        Dim OracleTNSFolderCol As Integer = -1
        Dim MySQLPortCol As Integer = -1
        Dim MariaDBPortCol As Integer = -1
        Dim InfluxDBPortCol As Integer = -1
        Dim InfluxIndexedCol As Integer = -1
        Dim InfluxRetentionCol As Integer = -1
        Dim InfluxVersionCol As Integer = -1
        Dim InfluxBucketCol As Integer = -1
        Dim InfluxOrgCol As Integer = -1
        Dim InfluxUrlCol As Integer = -1
        Dim InfluxTokenCol As Integer = -1
        Dim ClusterCol As Integer = -1
        Dim AccessKeyCol As Integer = -1
        Dim SecretKeyCol As Integer = -1
        Dim RedshiftPortCol As Integer = -1
        Dim AmazonRegionCol As Integer = -1
        Dim UrlCol As Integer = -1
        Dim MongoDBSrvCol As Integer = -1
        Dim EnableSSLCol As Integer = -1
        Dim SSLCertificateCol As Integer = -1
        ' Col and Val positions follow different orders. Example: the header "Logging Group
        ' Name,Log To CSV,Logging Type" gives LogGroupNameCol 0, LogToCSVCol 1 and LogTypeCol 2.
        ' The parameter blocks give LogGroupNameVal 0, LogTypeVal 1 and LogToCSVVal 2, because the
        ' LoggingType block comes before the LogToCSV block.
        Dim SSLKeyCol As Integer = -1

        'Positions in the parameter value array
        Dim LogGroupNameVal As Integer = -1
        ' Each of these is an index into both CSVColumnsdas and CSVValues, set only when the
        ' matching header was found. At -1 the parameter name is never added, so no value for that
        ' setting is passed on for any row.
        Dim LogTypeVal As Integer = -1
        ' The slots do not all hold text. The logging rate and snapshot time get Double values.
        ' The bulk copy and insert timeouts, retries, reconnect and wait times, day counts, batch
        ' size, bulk write count, offset and ports get Int32 values. The time of day gets a
        ' TimeSpan, and the rest get the trimmed cell text. The set call receives these mixed
        ' types in one Object array.
        Dim LogRateVal As Integer = -1
        Dim UseTagLogRateVal As Integer = -1
        Dim TagLogRateVal As Integer = -1
        Dim SnapshotTimeVal As Integer = -1
        Dim DeviceReadVal As Integer = -1
        Dim LoggingActiveVal As Integer = -1
        Dim UseTagActivateVal As Integer = -1
        Dim TagActivateVal As Integer = -1
        Dim TagEventDrivenVal As Integer = -1
        Dim DateTimeFieldVal As Integer = -1
        Dim DateTimeHighResVal As Integer = -1
        Dim WithTimeZoneVal As Integer = -1
        Dim LogWithTimeZoneVal As Integer = -1
        Dim ToUTCVal As Integer = -1
        Dim ToLocalTimeVal As Integer = -1
        Dim DateFormatVal As Integer = -1
        Dim TimeFormatVal As Integer = -1
        Dim IncludeTimeFieldVal As Integer = -1
        Dim TimeFieldNameVal As Integer = -1
        Dim UseMilliFieldVal As Integer = -1
        Dim MilliFieldNameVal As Integer = -1
        Dim UseMicroFieldVal As Integer = -1
        Dim MicroFieldNameVal As Integer = -1
        Dim UseNanoFieldVal As Integer = -1
        Dim NanoFieldNameVal As Integer = -1
        Dim ChangeTagFieldVal As Integer = -1
        Dim ChangeValueFieldVal As Integer = -1
        Dim ChangeValueTypeVal As Integer = -1
        Dim ChangeValueLengthVal As Integer = -1
        Dim ChangeDeadbandVal As Integer = -1
        Dim IncrementTimeVal As Integer = -1
        Dim NoTimeStampCheckVal As Integer = -1
        Dim NoBufferNullsVal As Integer = -1
        Dim NoBufferOnErrorVal As Integer = -1
        Dim WriteImmediatelyVal As Integer = -1
        Dim NoBufferOnIndexFailVal As Integer = -1
        Dim WriteSingleAfterFailVal As Integer = -1
        Dim StoredProcedureVal As Integer = -1
        Dim UseAppLockVal As Integer = -1
        Dim WithTableLockVal As Integer = -1
        Dim WithFireEventsVal As Integer = -1
        Dim BatchSizeVal As Integer = -1
        Dim BulkCopyTimeoutVal As Integer = -1
        Dim InsertTimeoutVal As Integer = -1
        Dim RetriesVal As Integer = -1
        Dim ReconnectTimeVal As Integer = -1
        Dim RetryWaitTimeVal As Integer = -1
        Dim BulkWriteRecordsVal As Integer = -1
        Dim OffsetHoursVal As Integer = -1
        Dim PrimaryIndexVal As Integer = -1
        Dim KeepItemsOnScanVal As Integer = -1
        Dim NoInitialValuesVal As Integer = -1
        Dim NoNullValuesVal As Integer = -1
        Dim OnlyOneRecordVal As Integer = -1
        Dim TimeOfDayVal As Integer = -1
        Dim PreviousDayVal As Integer = -1
        Dim RemoveOldDataVal As Integer = -1
        Dim RemoveOldDataDaysVal As Integer = -1
        Dim RemoveOldCSVVal As Integer = -1
        Dim RemoveOldCSVDaysVal As Integer = -1
        Dim LogToDBVal As Integer = -1
        Dim DBProviderVal As Integer = -1
        Dim DBServerVal As Integer = -1
        Dim UseTagDBServerVal As Integer = -1
        Dim TagDBServerVal As Integer = -1
        Dim DatabaseNameVal As Integer = -1
        Dim UseTagDatabaseVal As Integer = -1
        Dim TagDatabaseVal As Integer = -1
        Dim TableNameVal As Integer = -1
        Dim UseTagTableVal As Integer = -1
        Dim TagTableVal As Integer = -1
        Dim WinNTAuthVal As Integer = -1
        Dim TrustCertificateVal As Integer = -1
        Dim MySQLSSLModeVal As Integer = -1
        Dim ConnectTimeoutVal As Integer = -1
        Dim DBUserNameVal As Integer = -1
        Dim DBPasswordVal As Integer = -1
        ' This starts at -2 like its column, and only the comparison with -1 matters. The header
        ' pass replaces it exactly when the Log To CSV column exists.
        Dim LogToCSVVal As Integer = -2
        Dim AppendYearVal As Integer = -1
        Dim AppendMonthVal As Integer = -1
        Dim AppendDayVal As Integer = -1
        Dim AppendDateVal As Integer = -1
        Dim AppendHourVal As Integer = -1
        Dim AppendMinuteVal As Integer = -1
        Dim CSVHeaderVal As Integer = -1
        Dim CSVExtensionVal As Integer = -1
        Dim OverwriteCSVVal As Integer = -1
        Dim TrueAs1Val As Integer = -1
        Dim CSVPathVal As Integer = -1
        Dim UseTagCSVPathVal As Integer = -1
        Dim TagCSVPathVal As Integer = -1
        Dim CSVFileNameVal As Integer = -1
        Dim UseTagCSVFileVal As Integer = -1
        Dim TagCSVFileVal As Integer = -1
        Dim SeparatorVal As Integer = -1
        Dim UseTagConfirmVal As Integer = -1
        Dim TagConfirmVal As Integer = -1
        Dim UseTagErrorsVal As Integer = -1
        Dim TagErrorsVal As Integer = -1
        Dim UseDateAndTimeVal As Integer = -1
        Dim UpdateWithQueryVal As Integer = -1
        Dim InsertIfNoneVal As Integer = -1
        Dim QueryStringVal As Integer = -1
        Dim UseTagQueryVal As Integer = -1
        Dim TagQueryVal As Integer = -1
        Dim CreateTableVal As Integer = -1
        Dim DigitalLogTypeVal As Integer = -1
        Dim ConfirmOnBufferVal As Integer = -1
        Dim ParallelVal As Integer = -1
        Dim MongoDBPortVal As Integer = -1
        Dim CassandraPortVal As Integer = -1
        Dim PostgreSQLPortVal As Integer = -1
        Dim SQLServerPortVal As Integer = -1
        Dim OraclePortVal As Integer = -1
        Dim OracleTNSFileVal As Integer = -1
        Dim OracleTNSFolderVal As Integer = -1
        Dim MySQLPortVal As Integer = -1
        Dim MariaDBPortVal As Integer = -1
        Dim InfluxDBPortVal As Integer = -1
        Dim InfluxIndexedVal As Integer = -1
        Dim InfluxRetentionVal As Integer = -1
        Dim InfluxVersionVal As Integer = -1
        Dim InfluxBucketVal As Integer = -1
        Dim InfluxOrgVal As Integer = -1
        Dim InfluxUrlVal As Integer = -1
        Dim InfluxTokenVal As Integer = -1
        Dim ClusterVal As Integer = -1
        Dim AccessKeyVal As Integer = -1
        Dim SecretKeyVal As Integer = -1
        Dim RedshiftPortVal As Integer = -1
        Dim AmazonRegionVal As Integer = -1
        Dim UrlVal As Integer = -1
        Dim MongoDBSrvVal As Integer = -1
        Dim EnableSSLVal As Integer = -1
        Dim SSLCertificateVal As Integer = -1
        Dim SSLKeyVal As Integer = -1

        ' CharIndex walks a data row and InnerIndex walks a quoted field. QuoteCount counts the
        ' quotes seen in that field, the opening one included.
        Dim CharIndex, InnerIndex, QuoteCount As Integer

        ' These are the parameter names sent with CSVValues. Both are filled in the same order, so
        ' one index refers to one setting in both.
        Dim CSVColumnsdas As New List(Of String)
        ' The array starts empty and is resized once per found column, so its length always
        ' matches the number of parameter names.
        Dim CSVValues(-1) As Object
        ' CSVValueCounter is the next free slot and, after the header pass, the number of
        ' parameters. Example: a header with Logging Group Name, Logging Rate and DB Password
        ' gives a counter of 3, slots 0 to 2, LogRateVal 1 and DBPasswordVal 2.
        Dim CSVValueCounter As Integer = 0

        ' At least two elements are needed, the header plus one data row. An empty array, or a
        ' header alone, skips everything and returns Success with 0 added and 0 updated.
        If DBStrings.GetLength(0) - 1 > 0 Then

            ' DBString0 is the current element. DBString keeps the header text once it is set.
            For Each DBString0 As String In DBStrings

                ' DBString is set only from the first element. That element is parsed as the
                ' header, and every later element is a data row. An empty first element leaves
                ' DBString empty: it is parsed as a header with no known columns, and the import
                ' stops with the required-column error before any row is read.
                If DBString = "" Then

                    ' The header is taken from this one element only. Its text is searched and
                    ' split here, so a header spread over two elements is not joined, and the
                    ' second part is read as a data row.
                    DBString = DBString0

                    ' The file separator is detected, not configured. The character right after
                    ' the 18-character "Logging Group Name" header text is used. Example: "Logging
                    ' Group Name;Logging Type" gives ";". If that header is the last one on the
                    ' line, the comma default stays. A space typed between the header text and the
                    ' separator would be taken as the separator.
                    Dim StartOfLoggingGroupNameIndex As Integer = DBString.IndexOf("Logging Group Name")

                    ' IndexOf finds the first occurrence anywhere on the line, even inside a
                    ' longer header. With "Logging Group Names,Rate", the character after the 18
                    ' letters is "s", which then becomes the separator. When the text is absent,
                    ' the comma default stays and the required-column check below ends the import.
                    If StartOfLoggingGroupNameIndex >= 0 Then

                        ' +18 is the index just past the header text. The check keeps Substring
                        ' from reading past the end of the line.
                        If DBString.Length > StartOfLoggingGroupNameIndex + 18 Then

                            ' Example: a tab between "Logging Group Name" and the next header
                            ' gives a tab separator, so tab-delimited text is read with no other
                            ' setting. Only one character is taken, so a separator longer than one
                            ' character is never detected as a whole.
                            CSVSeparatorChar = DBString.Substring(StartOfLoggingGroupNameIndex + 18, 1)

                        End If

                    End If

                    ' The header line is split plainly, with no quote handling. Header names must
                    ' not be quoted or contain the separator, or they will not match any name
                    ' below.
                    ColumnNames = DBString0.Split(CSVSeparatorChar)

                    ' Every data row must parse to exactly this many fields, and unknown headers
                    ' count as well. A row with any other count is rejected as a whole.
                    ColumnCount = ColumnNames.GetLength(0)

                    ' The index starts at -1 so that the first header gets index 0 after the
                    ' increment.
                    CommaDelimitedIndex = -1
                    ' Split keeps empty pieces, so adjacent separators still count as columns.
                    ' "Logging Group Name,,Logging Rate" gives three headers, with Logging Rate at
                    ' position 2.
                    For Each ColumnNamesString In ColumnNames

                        CommaDelimitedIndex += 1

                        ' Trimming allows spaces around header names. The comparisons below are
                        ' exact and case-sensitive.
                        ColumnNamesString = ColumnNamesString.Trim

                        'Place all column positions in vars
                        If ColumnNamesString = "Logging Group Name" Then LogGroupNameCol = CommaDelimitedIndex
                        ' Every header is tested against every name. When a name appears twice,
                        ' the later column wins. Headers that match nothing are ignored, but they
                        ' still count toward ColumnCount.
                        If ColumnNamesString = "Logging Type" Then LogTypeCol = CommaDelimitedIndex
                        If ColumnNamesString = "Logging Rate" Then LogRateCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Tag Value For Logging Rate" Then UseTagLogRateCol = CommaDelimitedIndex
                        If ColumnNamesString = "Tag For Logging Rate" Then TagLogRateCol = CommaDelimitedIndex
                        If ColumnNamesString = "Snapshot Time" Then SnapshotTimeCol = CommaDelimitedIndex
                        If ColumnNamesString = "Perform OPC Device Read" Then DeviceReadCol = CommaDelimitedIndex
                        If ColumnNamesString = "Logging Active" Then LoggingActiveCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Tag Value To Activate Logging" Then UseTagActivateCol = CommaDelimitedIndex
                        If ColumnNamesString = "Tag For Activate Logging" Then TagActivateCol = CommaDelimitedIndex
                        If ColumnNamesString = "Tag For Event Driven Logging" Then TagEventDrivenCol = CommaDelimitedIndex
                        If ColumnNamesString = "Event Driven Digital Log Type" Then DigitalLogTypeCol = CommaDelimitedIndex
                        If ColumnNamesString = "DateTime Field Name" Then DateTimeFieldCol = CommaDelimitedIndex
                        If ColumnNamesString = "DateTime Field High Precision" Then DateTimeHighResCol = CommaDelimitedIndex
                        ' The comparisons test equality, not containment, so "Log With Time Zone"
                        ' on the next line sets only LogWithTimeZoneCol and never this one. The
                        ' same holds for "Remove Old Data" and "Remove Old Data Days".
                        If ColumnNamesString = "With Time Zone" Then WithTimeZoneCol = CommaDelimitedIndex
                        If ColumnNamesString = "Log With Time Zone" Then LogWithTimeZoneCol = CommaDelimitedIndex
                        If ColumnNamesString = "Convert Timestamps To UTC" Then ToUTCCol = CommaDelimitedIndex
                        If ColumnNamesString = "Convert Timestamps To Local Time" Then ToLocalTimeCol = CommaDelimitedIndex
                        ' The header text "Data Format" sets DateFormatCol, and its cells are
                        ' later sent as the Date_Format parameter.
                        If ColumnNamesString = "Data Format" Then DateFormatCol = CommaDelimitedIndex
                        If ColumnNamesString = "Time Format" Then TimeFormatCol = CommaDelimitedIndex
                        If ColumnNamesString = "Include Time Field" Then IncludeTimeFieldCol = CommaDelimitedIndex
                        If ColumnNamesString = "Time Field Name" Then TimeFieldNameCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use MilliSecond Field" Then UseMilliFieldCol = CommaDelimitedIndex
                        If ColumnNamesString = "MilliSecond Field Name" Then MilliFieldNameCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use MicroSecond Field" Then UseMicroFieldCol = CommaDelimitedIndex
                        If ColumnNamesString = "MicroSecond Field Name" Then MicroFieldNameCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use NanoSecond Field" Then UseNanoFieldCol = CommaDelimitedIndex
                        If ColumnNamesString = "NanoSecond Field Name" Then NanoFieldNameCol = CommaDelimitedIndex
                        ' Either spelling maps to the same column. If both appear, the later one
                        ' wins.
                        If ColumnNamesString = "Data Change Tag Field Name" Or ColumnNamesString = "Narrow Tag Field Name" Then ChangeTagFieldCol = CommaDelimitedIndex
                        If ColumnNamesString = "Data Change Value Field Name" Or ColumnNamesString = "Narrow Value Field Name" Then ChangeValueFieldCol = CommaDelimitedIndex
                        If ColumnNamesString = "Data Change Value Data Type" Or ColumnNamesString = "Narrow Value Data Type" Then ChangeValueTypeCol = CommaDelimitedIndex
                        If ColumnNamesString = "Data Change Value Text Length" Or ColumnNamesString = "Narrow Value Text Length" Then ChangeValueLengthCol = CommaDelimitedIndex
                        If ColumnNamesString = "Data Change Deadband" Then ChangeDeadbandCol = CommaDelimitedIndex
                        If ColumnNamesString = "Increment Time When Multiple Tags Per Field" Then IncrementTimeCol = CommaDelimitedIndex
                        If ColumnNamesString = "Disable New Time Stamp Check" Then NoTimeStampCheckCol = CommaDelimitedIndex
                        If ColumnNamesString = "Do Not Buffer When Nulls Are Not Allowed In Database" Then NoBufferNullsCol = CommaDelimitedIndex
                        If ColumnNamesString = "Do Not Buffer On Error" Then NoBufferOnErrorCol = CommaDelimitedIndex
                        If ColumnNamesString = "Write Data Immediately" Then WriteImmediatelyCol = CommaDelimitedIndex
                        If ColumnNamesString = "Do Not Buffer On Primary Index Failure" Then NoBufferOnIndexFailCol = CommaDelimitedIndex
                        If ColumnNamesString = "Write Single After Multiple Write Fail" Then WriteSingleAfterFailCol = CommaDelimitedIndex
                        If ColumnNamesString = "Stored Procedure Logging" Then StoredProcedureCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Get App Lock" Then UseAppLockCol = CommaDelimitedIndex
                        If ColumnNamesString = "Multiple Write With TableLock" Then WithTableLockCol = CommaDelimitedIndex
                        If ColumnNamesString = "Multiple Write With FireEvents" Then WithFireEventsCol = CommaDelimitedIndex
                        If ColumnNamesString = "Bulk Copy Batch Size" Then BatchSizeCol = CommaDelimitedIndex
                        If ColumnNamesString = "Bulk Copy Timeout" Then BulkCopyTimeoutCol = CommaDelimitedIndex
                        If ColumnNamesString = "Single Insert Timeout" Then InsertTimeoutCol = CommaDelimitedIndex
                        If ColumnNamesString = "Number Of Retries" Then RetriesCol = CommaDelimitedIndex
                        If ColumnNamesString = "Reconnect Time" Then ReconnectTimeCol = CommaDelimitedIndex
                        If ColumnNamesString = "Retry Wait Time" Then RetryWaitTimeCol = CommaDelimitedIndex
                        If ColumnNamesString = "Number Of Records For Bulk Write" Then BulkWriteRecordsCol = CommaDelimitedIndex
                        If ColumnNamesString = "Time Stamp Offset Hours" Then OffsetHoursCol = CommaDelimitedIndex
                        If ColumnNamesString = "Create Primary Index For Event Logging" Then PrimaryIndexCol = CommaDelimitedIndex
                        If ColumnNamesString = "Keep Items On Scan When Disabled" Then KeepItemsOnScanCol = CommaDelimitedIndex
                        If ColumnNamesString = "Disable Logging Initial Values On Active" Then NoInitialValuesCol = CommaDelimitedIndex
                        If ColumnNamesString = "Disable Logging Null Values" Then NoNullValuesCol = CommaDelimitedIndex
                        If ColumnNamesString = "Create Only One Record" Then OnlyOneRecordCol = CommaDelimitedIndex
                        If ColumnNamesString = "Time Of Day To Log Data" Then TimeOfDayCol = CommaDelimitedIndex
                        If ColumnNamesString = "Set Date And Time To Previous Day" Then PreviousDayCol = CommaDelimitedIndex
                        If ColumnNamesString = "Remove Old Data" Then RemoveOldDataCol = CommaDelimitedIndex
                        If ColumnNamesString = "Remove Old Data Days" Then RemoveOldDataDaysCol = CommaDelimitedIndex
                        If ColumnNamesString = "Remove Old CSV Files" Then RemoveOldCSVCol = CommaDelimitedIndex
                        If ColumnNamesString = "Remove Old CSV Files Days" Then RemoveOldCSVDaysCol = CommaDelimitedIndex
                        If ColumnNamesString = "Log To DB" Then LogToDBCol = CommaDelimitedIndex
                        If ColumnNamesString = "DB Provider" Then DBProviderCol = CommaDelimitedIndex
                        If ColumnNamesString = "DB Server Name" Then DBServerCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Tag Value For DB Server Name" Then UseTagDBServerCol = CommaDelimitedIndex
                        ' Only the exact text "Tag For For DB Server Name" is recognised for this
                        ' setting. Any other wording matches nothing, so its cells are ignored
                        ' while the column still counts toward ColumnCount.
                        If ColumnNamesString = "Tag For For DB Server Name" Then TagDBServerCol = CommaDelimitedIndex
                        If ColumnNamesString = "Database Name" Then DatabaseNameCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Tag Value For Database Name" Then UseTagDatabaseCol = CommaDelimitedIndex
                        If ColumnNamesString = "Tag For Database Name" Then TagDatabaseCol = CommaDelimitedIndex
                        ' Cluster, Access Key, Secret Key and Amazon Region are matched here, but
                        ' their parameter blocks come near the end, so their slots in CSVValues
                        ' follow the InfluxDB ones.
                        If ColumnNamesString = "Cluster" Then ClusterCol = CommaDelimitedIndex
                        If ColumnNamesString = "Access Key" Then AccessKeyCol = CommaDelimitedIndex
                        If ColumnNamesString = "Secret Key" Then SecretKeyCol = CommaDelimitedIndex
                        If ColumnNamesString = "Amazon Region" Then AmazonRegionCol = CommaDelimitedIndex
                        If ColumnNamesString = "Enable SSL" Then EnableSSLCol = CommaDelimitedIndex
                        If ColumnNamesString = "SSL Certificate" Then SSLCertificateCol = CommaDelimitedIndex
                        If ColumnNamesString = "SSL Key" Then SSLKeyCol = CommaDelimitedIndex
                        If ColumnNamesString = "MongoDB Srv" Then MongoDBSrvCol = CommaDelimitedIndex
                        If ColumnNamesString = "Table Name" Then TableNameCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Tag Value For Table Name" Then UseTagTableCol = CommaDelimitedIndex
                        If ColumnNamesString = "Tag For Table Name" Then TagTableCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use WinNT Authentication" Then WinNTAuthCol = CommaDelimitedIndex
                        If ColumnNamesString = "Trust Server Certificate" Then TrustCertificateCol = CommaDelimitedIndex
                        If ColumnNamesString = "MySQL SSL Mode" Then MySQLSSLModeCol = CommaDelimitedIndex
                        If ColumnNamesString = "Connect Timeout" Then ConnectTimeoutCol = CommaDelimitedIndex
                        If ColumnNamesString = "DB User Name" Then DBUserNameCol = CommaDelimitedIndex
                        If ColumnNamesString = "DB Password" Then DBPasswordCol = CommaDelimitedIndex
                        If ColumnNamesString = "Parallel Processing" Then ParallelCol = CommaDelimitedIndex
                        If ColumnNamesString = "Log To CSV" Then LogToCSVCol = CommaDelimitedIndex
                        If ColumnNamesString = "Path For CSV File Name" Then CSVPathCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Tag Value To Change Path For CSV File Name" Then UseTagCSVPathCol = CommaDelimitedIndex
                        If ColumnNamesString = "Tag For Path For CSV File Name" Then TagCSVPathCol = CommaDelimitedIndex
                        If ColumnNamesString = "CSV File Name" Then CSVFileNameCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Tag Value To Change CSV File Name" Then UseTagCSVFileCol = CommaDelimitedIndex
                        If ColumnNamesString = "Tag For CSV File Name" Then TagCSVFileCol = CommaDelimitedIndex
                        If ColumnNamesString = "Append Year To CSV File Name" Then AppendYearCol = CommaDelimitedIndex
                        If ColumnNamesString = "Append Month To CSV File Name" Then AppendMonthCol = CommaDelimitedIndex
                        If ColumnNamesString = "Append Day To CSV File Name" Then AppendDayCol = CommaDelimitedIndex
                        If ColumnNamesString = "Append Date To CSV File Name" Then AppendDateCol = CommaDelimitedIndex
                        If ColumnNamesString = "Append Hour To CSV File Name" Then AppendHourCol = CommaDelimitedIndex
                        If ColumnNamesString = "Append Minute To CSV File Name" Then AppendMinuteCol = CommaDelimitedIndex
                        If ColumnNamesString = "Include CSV Header" Then CSVHeaderCol = CommaDelimitedIndex
                        If ColumnNamesString = "CSV File Name Extension" Then CSVExtensionCol = CommaDelimitedIndex
                        If ColumnNamesString = "Overwrite CSV File" Then OverwriteCSVCol = CommaDelimitedIndex
                        If ColumnNamesString = "Log Boolean True As 1" Then TrueAs1Col = CommaDelimitedIndex
                        If ColumnNamesString = "CSV Separator Character" Then SeparatorCol = CommaDelimitedIndex
                        If ColumnNamesString = "Use Tag Value For Confirmation" Then UseTagConfirmCol = CommaDelimitedIndex
                        If ColumnNamesString = "Tag For Confirmation" Then TagConfirmCol = CommaDelimitedIndex
                        ' The compact and the spaced forms are both accepted for this setting and
                        ' for the query and date-and-time settings that follow.
                        If ColumnNamesString = "UseTagValueForErrors" Or ColumnNamesString = "Use Tag Value For Errors" Then UseTagErrorsCol = CommaDelimitedIndex
                        If ColumnNamesString = "TagForErrors" Or ColumnNamesString = "Tag For Errors" Then TagErrorsCol = CommaDelimitedIndex
                        If ColumnNamesString = "Confirm With Success When Written To Buffer" Then ConfirmOnBufferCol = CommaDelimitedIndex
                        If ColumnNamesString = "UseDateAndTimeField" Or ColumnNamesString = "Use Date And Time Field" Then UseDateAndTimeCol = CommaDelimitedIndex
                        If ColumnNamesString = "UpdateWithQueryString" Or ColumnNamesString = "Update With Query String" Then UpdateWithQueryCol = CommaDelimitedIndex
                        ' The spaced form must read "Insert If Query Records Does Not Exist", and
                        ' the compact form is "InsertIfQueryRecordsDoNotExist". Each is matched
                        ' exactly.
                        If ColumnNamesString = "InsertIfQueryRecordsDoNotExist" Or ColumnNamesString = "Insert If Query Records Does Not Exist" Then InsertIfNoneCol = CommaDelimitedIndex
                        If ColumnNamesString = "QueryString" Or ColumnNamesString = "Query String" Then QueryStringCol = CommaDelimitedIndex
                        If ColumnNamesString = "UseTagValueForQueryString" Or ColumnNamesString = "Use Tag Value For Query String" Then UseTagQueryCol = CommaDelimitedIndex
                        If ColumnNamesString = "TagForQueryString" Or ColumnNamesString = "Tag For Query String" Then TagQueryCol = CommaDelimitedIndex
                        If ColumnNamesString = "Create And Verify Table" Then CreateTableCol = CommaDelimitedIndex
                        If ColumnNamesString = "MongoDB Port" Then MongoDBPortCol = CommaDelimitedIndex
                        If ColumnNamesString = "Cassandra Port" Then CassandraPortCol = CommaDelimitedIndex
                        If ColumnNamesString = "PostgreSQL Port" Then PostgreSQLPortCol = CommaDelimitedIndex
                        If ColumnNamesString = "SQL Server Port" Then SQLServerPortCol = CommaDelimitedIndex
                        If ColumnNamesString = "Oracle Port" Then OraclePortCol = CommaDelimitedIndex
                        If ColumnNamesString = "Oracle Use TNS Names File" Then OracleTNSFileCol = CommaDelimitedIndex
                        If ColumnNamesString = "Oracle TNS Names Folder" Then OracleTNSFolderCol = CommaDelimitedIndex
                        ' The comparison is case-sensitive, so only "mySQL Port" with a lowercase
                        ' m is matched, and "MySQL Port" is ignored.
                        If ColumnNamesString = "mySQL Port" Then MySQLPortCol = CommaDelimitedIndex
                        If ColumnNamesString = "MariaDB Port" Then MariaDBPortCol = CommaDelimitedIndex
                        If ColumnNamesString = "InfluxDB Port" Then InfluxDBPortCol = CommaDelimitedIndex
                        If ColumnNamesString = "Redshift Port" Then RedshiftPortCol = CommaDelimitedIndex
                        If ColumnNamesString = "InfluxDB Indexed Fields" Then InfluxIndexedCol = CommaDelimitedIndex
                        If ColumnNamesString = "InfluxDB Retention Time" Then InfluxRetentionCol = CommaDelimitedIndex
                        If ColumnNamesString = "InfluxDB Version" Then InfluxVersionCol = CommaDelimitedIndex
                        If ColumnNamesString = "InfluxDB Bucket" Then InfluxBucketCol = CommaDelimitedIndex
                        If ColumnNamesString = "InfluxDB Org" Then InfluxOrgCol = CommaDelimitedIndex
                        If ColumnNamesString = "InfluxDB Url" Then InfluxUrlCol = CommaDelimitedIndex
                        If ColumnNamesString = "InfluxDB Token" Then InfluxTokenCol = CommaDelimitedIndex
                        ' Because the test is equality and not a substring search, "InfluxDB Url"
                        ' sets only InfluxUrlCol and never UrlCol.
                        If ColumnNamesString = "Url" Then UrlCol = CommaDelimitedIndex

                    Next

                    ' The check runs before any row is read, so a file without this column changes
                    ' nothing. All other columns are optional.
                    If LogGroupNameCol < 0 Then
                        ' This return happens inside the header pass. No group has been looked up
                        ' or added yet, and the added and updated counts are not part of the
                        ' message.
                        Result(0) = "Error"
                        Result(1) = "No Logging Groups were imported.  Logging Group Name column is required"
                        Return Result
                    End If

                    'Get parameter names for the columns present.
                    If LogGroupNameCol > -1 Then
                        ' Parameters are listed in the order of these blocks, not in header order.
                        ' Name is always first, at index 0, because the check above returns when
                        ' its column is missing.
                        CSVColumnsdas.Add("Name")
                        ' ReDim without Preserve is enough here, because only the size matters at
                        ' this point: every slot is filled from each row before it is applied.
                        ' After the last block, the length of CSVValues equals
                        ' CSVColumnsdas.Count.
                        ReDim CSVValues(CSVValueCounter)
                        ' This is 0 on every run that gets past the required-column check. The
                        ' Name slot gets the same trimmed cell text that was used to find or add
                        ' the group.
                        LogGroupNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If LogTypeCol > -1 Then
                        CSVColumnsdas.Add("LoggingType")
                        ReDim CSVValues(CSVValueCounter)
                        LogTypeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' The LoggingRate slot receives a Double converted from the cell during the
                    ' row pass, with 1.0 when conversion fails, and never the raw text.
                    If LogRateCol > -1 Then
                        CSVColumnsdas.Add("LoggingRate")
                        ReDim CSVValues(CSVValueCounter)
                        LogRateVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagLogRateCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueForLoggingRate")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagLogRateVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagLogRateCol > -1 Then
                        CSVColumnsdas.Add("TagForLoggingRate")
                        ReDim CSVValues(CSVValueCounter)
                        TagLogRateVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' SnapshotTime is also converted to a Double, with 60.0 as its fallback.
                    If SnapshotTimeCol > -1 Then
                        CSVColumnsdas.Add("SnapshotTime")
                        ReDim CSVValues(CSVValueCounter)
                        SnapshotTimeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DeviceReadCol > -1 Then
                        CSVColumnsdas.Add("PerformOPCDeviceRead")
                        ReDim CSVValues(CSVValueCounter)
                        DeviceReadVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If LoggingActiveCol > -1 Then
                        CSVColumnsdas.Add("LoggingActive")
                        ReDim CSVValues(CSVValueCounter)
                        LoggingActiveVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagActivateCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueToActivateLogging")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagActivateVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagActivateCol > -1 Then
                        CSVColumnsdas.Add("TagForActivateLogging")
                        ReDim CSVValues(CSVValueCounter)
                        TagActivateVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagEventDrivenCol > -1 Then
                        CSVColumnsdas.Add("TagForEventDrivenLogging")
                        ReDim CSVValues(CSVValueCounter)
                        TagEventDrivenVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DigitalLogTypeCol > -1 Then
                        CSVColumnsdas.Add("EventDrivenDigitalLogType")
                        ReDim CSVValues(CSVValueCounter)
                        DigitalLogTypeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DateTimeFieldCol > -1 Then
                        CSVColumnsdas.Add("DateTimeFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        DateTimeFieldVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DateTimeHighResCol > -1 Then
                        CSVColumnsdas.Add("DateTimeFieldHighRes")
                        ReDim CSVValues(CSVValueCounter)
                        DateTimeHighResVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If WithTimeZoneCol > -1 Then
                        CSVColumnsdas.Add("WithTimeZone")
                        ReDim CSVValues(CSVValueCounter)
                        WithTimeZoneVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If LogWithTimeZoneCol > -1 Then
                        CSVColumnsdas.Add("LogWithTimeZone")
                        ReDim CSVValues(CSVValueCounter)
                        LogWithTimeZoneVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ToUTCCol > -1 Then
                        CSVColumnsdas.Add("ConvertTimestampsToUTC")
                        ReDim CSVValues(CSVValueCounter)
                        ToUTCVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ToLocalTimeCol > -1 Then
                        CSVColumnsdas.Add("ConvertTimestampsToLocalTime")
                        ReDim CSVValues(CSVValueCounter)
                        ToLocalTimeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DateFormatCol > -1 Then
                        CSVColumnsdas.Add("Date_Format")
                        ReDim CSVValues(CSVValueCounter)
                        DateFormatVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TimeFormatCol > -1 Then
                        CSVColumnsdas.Add("Time_Format")
                        ReDim CSVValues(CSVValueCounter)
                        TimeFormatVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If IncludeTimeFieldCol > -1 Then
                        CSVColumnsdas.Add("IncludeTimeField")
                        ReDim CSVValues(CSVValueCounter)
                        IncludeTimeFieldVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TimeFieldNameCol > -1 Then
                        CSVColumnsdas.Add("TimeFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        TimeFieldNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseMilliFieldCol > -1 Then
                        CSVColumnsdas.Add("UseMilliSecondFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        UseMilliFieldVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If MilliFieldNameCol > -1 Then
                        CSVColumnsdas.Add("MilliSecondFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        MilliFieldNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseMicroFieldCol > -1 Then
                        CSVColumnsdas.Add("UseMicroSecondFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        UseMicroFieldVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If MicroFieldNameCol > -1 Then
                        CSVColumnsdas.Add("MicroSecondFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        MicroFieldNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseNanoFieldCol > -1 Then
                        CSVColumnsdas.Add("UseNanoSecondFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        UseNanoFieldVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If NanoFieldNameCol > -1 Then
                        CSVColumnsdas.Add("NanoSecondFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        NanoFieldNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ChangeTagFieldCol > -1 Then
                        ' Both the "Data Change" and the "Narrow" header spellings send the same
                        ' DataChangeTagFieldName parameter. The three paired headers after it work
                        ' the same way.
                        CSVColumnsdas.Add("DataChangeTagFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        ChangeTagFieldVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ChangeValueFieldCol > -1 Then
                        CSVColumnsdas.Add("DataChangeValueFieldName")
                        ReDim CSVValues(CSVValueCounter)
                        ChangeValueFieldVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ChangeValueTypeCol > -1 Then
                        CSVColumnsdas.Add("DataChangeValueDataType")
                        ReDim CSVValues(CSVValueCounter)
                        ChangeValueTypeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ChangeValueLengthCol > -1 Then
                        CSVColumnsdas.Add("DataChangeValueTextLength")
                        ReDim CSVValues(CSVValueCounter)
                        ChangeValueLengthVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ChangeDeadbandCol > -1 Then
                        CSVColumnsdas.Add("DataChangeDeadband")
                        ReDim CSVValues(CSVValueCounter)
                        ChangeDeadbandVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If IncrementTimeCol > -1 Then
                        CSVColumnsdas.Add("IncrementTimeWhenMultipleTagsPerField")
                        ReDim CSVValues(CSVValueCounter)
                        IncrementTimeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If NoTimeStampCheckCol > -1 Then
                        CSVColumnsdas.Add("DisableNewTimeStampCheck")
                        ReDim CSVValues(CSVValueCounter)
                        NoTimeStampCheckVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If NoBufferNullsCol > -1 Then
                        CSVColumnsdas.Add("DoNotBufferWhenNullsAreNotAllowedInDatabase")
                        ReDim CSVValues(CSVValueCounter)
                        NoBufferNullsVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If NoBufferOnErrorCol > -1 Then
                        CSVColumnsdas.Add("DoNotBufferOnError")
                        ReDim CSVValues(CSVValueCounter)
                        NoBufferOnErrorVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If WriteImmediatelyCol > -1 Then
                        CSVColumnsdas.Add("WriteDataImmediately")
                        ReDim CSVValues(CSVValueCounter)
                        WriteImmediatelyVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If NoBufferOnIndexFailCol > -1 Then
                        CSVColumnsdas.Add("DoNotBufferOnPrimaryIndexFailure")
                        ReDim CSVValues(CSVValueCounter)
                        NoBufferOnIndexFailVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If WriteSingleAfterFailCol > -1 Then
                        CSVColumnsdas.Add("WriteSingleAfterMultipleWriteFail")
                        ReDim CSVValues(CSVValueCounter)
                        WriteSingleAfterFailVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If StoredProcedureCol > -1 Then
                        CSVColumnsdas.Add("StoredProcedureLogging")
                        ReDim CSVValues(CSVValueCounter)
                        StoredProcedureVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseAppLockCol > -1 Then
                        CSVColumnsdas.Add("UseGetAppLock")
                        ReDim CSVValues(CSVValueCounter)
                        UseAppLockVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If WithTableLockCol > -1 Then
                        CSVColumnsdas.Add("MultipleWriteWithTableLock")
                        ReDim CSVValues(CSVValueCounter)
                        WithTableLockVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If WithFireEventsCol > -1 Then
                        CSVColumnsdas.Add("MultipleWriteWithFireEvents")
                        ReDim CSVValues(CSVValueCounter)
                        WithFireEventsVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' The integer settings get one slot each, like the others. In the row pass
                    ' their cells are converted with Convert.ToInt32, and a fixed fallback is
                    ' stored when that throws.
                    If BatchSizeCol > -1 Then
                        CSVColumnsdas.Add("BulkCopyBatchSize")
                        ReDim CSVValues(CSVValueCounter)
                        BatchSizeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If BulkCopyTimeoutCol > -1 Then
                        CSVColumnsdas.Add("BulkCopyTimeout")
                        ReDim CSVValues(CSVValueCounter)
                        BulkCopyTimeoutVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' The "Single Insert Timeout" header is sent as the parameter named Timeout.
                    If InsertTimeoutCol > -1 Then
                        CSVColumnsdas.Add("Timeout")
                        ReDim CSVValues(CSVValueCounter)
                        InsertTimeoutVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If RetriesCol > -1 Then
                        CSVColumnsdas.Add("NumberOfRetries")
                        ReDim CSVValues(CSVValueCounter)
                        RetriesVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ReconnectTimeCol > -1 Then
                        CSVColumnsdas.Add("ReconnectTime")
                        ReDim CSVValues(CSVValueCounter)
                        ReconnectTimeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If RetryWaitTimeCol > -1 Then
                        CSVColumnsdas.Add("RetryWaitTime")
                        ReDim CSVValues(CSVValueCounter)
                        RetryWaitTimeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' The "Number Of Records For Bulk Write" header is sent as MultipleWriteLimit.
                    If BulkWriteRecordsCol > -1 Then
                        CSVColumnsdas.Add("MultipleWriteLimit")
                        ReDim CSVValues(CSVValueCounter)
                        BulkWriteRecordsVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If OffsetHoursCol > -1 Then
                        CSVColumnsdas.Add("TimeStampOffsetHours")
                        ReDim CSVValues(CSVValueCounter)
                        OffsetHoursVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If PrimaryIndexCol > -1 Then
                        CSVColumnsdas.Add("CreatePrimaryIndexForEventLogging")
                        ReDim CSVValues(CSVValueCounter)
                        PrimaryIndexVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If KeepItemsOnScanCol > -1 Then
                        CSVColumnsdas.Add("KeepItemsOnScanWhenDisabled")
                        ReDim CSVValues(CSVValueCounter)
                        KeepItemsOnScanVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If NoInitialValuesCol > -1 Then
                        CSVColumnsdas.Add("DisableLoggingInitialValuesOnActive")
                        ReDim CSVValues(CSVValueCounter)
                        NoInitialValuesVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If NoNullValuesCol > -1 Then
                        CSVColumnsdas.Add("DisableLoggingNullValues")
                        ReDim CSVValues(CSVValueCounter)
                        NoNullValuesVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If OnlyOneRecordCol > -1 Then
                        CSVColumnsdas.Add("CreateOnlyOneRecord")
                        ReDim CSVValues(CSVValueCounter)
                        OnlyOneRecordVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' This slot is later filled with a TimeSpan built from the cell, never with
                    ' the cell text.
                    If TimeOfDayCol > -1 Then
                        CSVColumnsdas.Add("TimeOfDayToLogData")
                        ReDim CSVValues(CSVValueCounter)
                        TimeOfDayVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If

                    If PreviousDayCol > -1 Then
                        CSVColumnsdas.Add("SetDateAndTimeToPreviousDay")
                        ReDim CSVValues(CSVValueCounter)
                        PreviousDayVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If RemoveOldDataCol > -1 Then
                        CSVColumnsdas.Add("RemoveOldData")
                        ReDim CSVValues(CSVValueCounter)
                        RemoveOldDataVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If RemoveOldDataDaysCol > -1 Then
                        CSVColumnsdas.Add("RemoveOldDataDays")
                        ReDim CSVValues(CSVValueCounter)
                        RemoveOldDataDaysVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If RemoveOldCSVCol > -1 Then
                        CSVColumnsdas.Add("RemoveOldCSVFiles")
                        ReDim CSVValues(CSVValueCounter)
                        RemoveOldCSVVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If RemoveOldCSVDaysCol > -1 Then
                        CSVColumnsdas.Add("RemoveOldCSVFilesDays")
                        ReDim CSVValues(CSVValueCounter)
                        RemoveOldCSVDaysVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If

                    ' In the parameter list, LogToCSV comes after the remove-old-data settings,
                    ' and the CSV naming settings follow it. The set call receives this order, not
                    ' the header order.
                    If LogToCSVCol > -1 Then
                        CSVColumnsdas.Add("LogToCSV")
                        ReDim CSVValues(CSVValueCounter)
                        LogToCSVVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If AppendYearCol > -1 Then
                        CSVColumnsdas.Add("AppendYearToCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        AppendYearVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If AppendMonthCol > -1 Then
                        CSVColumnsdas.Add("AppendMonthToCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        AppendMonthVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If AppendDayCol > -1 Then
                        CSVColumnsdas.Add("AppendDayToCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        AppendDayVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If AppendDateCol > -1 Then
                        CSVColumnsdas.Add("AppendDateToCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        AppendDateVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If AppendHourCol > -1 Then
                        CSVColumnsdas.Add("AppendHourToCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        AppendHourVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If AppendMinuteCol > -1 Then
                        CSVColumnsdas.Add("AppendMinuteToCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        AppendMinuteVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If CSVHeaderCol > -1 Then
                        CSVColumnsdas.Add("IncludeCSVHeader")
                        ReDim CSVValues(CSVValueCounter)
                        CSVHeaderVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If CSVExtensionCol > -1 Then
                        CSVColumnsdas.Add("CSVFileNameExtension")
                        ReDim CSVValues(CSVValueCounter)
                        CSVExtensionVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If CSVPathCol > -1 Then
                        CSVColumnsdas.Add("PathForCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        CSVPathVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagCSVPathCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueToChangePathForCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagCSVPathVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagCSVPathCol > -1 Then
                        CSVColumnsdas.Add("TagForPathForCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        TagCSVPathVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If CSVFileNameCol > -1 Then
                        CSVColumnsdas.Add("CSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        CSVFileNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagCSVFileCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueToChangeCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagCSVFileVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagCSVFileCol > -1 Then
                        CSVColumnsdas.Add("TagForCSVFileName")
                        ReDim CSVValues(CSVValueCounter)
                        TagCSVFileVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' LogToDB and the server, database and table names come after all the CSV file
                    ' settings in the parameter list. The tag-based variants of those names come
                    ' only after the credentials.
                    If LogToDBCol > -1 Then
                        CSVColumnsdas.Add("LogToDB")
                        ReDim CSVValues(CSVValueCounter)
                        LogToDBVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DBProviderCol > -1 Then
                        CSVColumnsdas.Add("DBProvider")
                        ReDim CSVValues(CSVValueCounter)
                        DBProviderVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DBServerCol > -1 Then
                        CSVColumnsdas.Add("DBServerName")
                        ReDim CSVValues(CSVValueCounter)
                        DBServerVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If

                    If DatabaseNameCol > -1 Then
                        CSVColumnsdas.Add("DatabaseName")
                        ReDim CSVValues(CSVValueCounter)
                        DatabaseNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If

                    If TableNameCol > -1 Then
                        CSVColumnsdas.Add("TableName")
                        ReDim CSVValues(CSVValueCounter)
                        TableNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If

                    If WinNTAuthCol > -1 Then
                        CSVColumnsdas.Add("UseWinNTAuthentication")
                        ReDim CSVValues(CSVValueCounter)
                        WinNTAuthVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TrustCertificateCol > -1 Then
                        CSVColumnsdas.Add("TrustServerCertificate")
                        ReDim CSVValues(CSVValueCounter)
                        TrustCertificateVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If MySQLSSLModeCol > -1 Then
                        CSVColumnsdas.Add("MySQLSSLMode")
                        ReDim CSVValues(CSVValueCounter)
                        MySQLSSLModeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ConnectTimeoutCol > -1 Then
                        CSVColumnsdas.Add("ConnectTimeout")
                        ReDim CSVValues(CSVValueCounter)
                        ConnectTimeoutVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DBUserNameCol > -1 Then
                        CSVColumnsdas.Add("DBUserName")
                        ReDim CSVValues(CSVValueCounter)
                        DBUserNameVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If DBPasswordCol > -1 Then
                        CSVColumnsdas.Add("DBPassword")
                        ReDim CSVValues(CSVValueCounter)
                        DBPasswordVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagDBServerCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueForDBServerName")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagDBServerVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagDBServerCol > -1 Then
                        CSVColumnsdas.Add("TagForDBServerName")
                        ReDim CSVValues(CSVValueCounter)
                        TagDBServerVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagDatabaseCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueForDatabaseName")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagDatabaseVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagDatabaseCol > -1 Then
                        CSVColumnsdas.Add("TagForDatabaseName")
                        ReDim CSVValues(CSVValueCounter)
                        TagDatabaseVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagTableCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueForTableName")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagTableVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagTableCol > -1 Then
                        CSVColumnsdas.Add("TagForTableName")
                        ReDim CSVValues(CSVValueCounter)
                        TagTableVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If SeparatorCol > -1 Then
                        CSVColumnsdas.Add("CSVSeparatorCharacter")
                        ReDim CSVValues(CSVValueCounter)
                        SeparatorVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagConfirmCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueForConfirmation")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagConfirmVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagConfirmCol > -1 Then
                        CSVColumnsdas.Add("TagForConfirmation")
                        ReDim CSVValues(CSVValueCounter)
                        TagConfirmVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagErrorsCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueForErrors")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagErrorsVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagErrorsCol > -1 Then
                        CSVColumnsdas.Add("TagForErrors")
                        ReDim CSVValues(CSVValueCounter)
                        TagErrorsVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ConfirmOnBufferCol > -1 Then
                        CSVColumnsdas.Add("ConfirmWithSuccessWhenWrittenToBuffer")
                        ReDim CSVValues(CSVValueCounter)
                        ConfirmOnBufferVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ParallelCol > -1 Then
                        CSVColumnsdas.Add("ParallelProcessing")
                        ReDim CSVValues(CSVValueCounter)
                        ParallelVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' The query and date-and-time settings are always sent under their compact
                    ' parameter names, whichever header form the file used.
                    If UseDateAndTimeCol > -1 Then
                        CSVColumnsdas.Add("UseDateAndTimeField")
                        ReDim CSVValues(CSVValueCounter)
                        UseDateAndTimeVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UpdateWithQueryCol > -1 Then
                        CSVColumnsdas.Add("UpdateWithQueryString")
                        ReDim CSVValues(CSVValueCounter)
                        UpdateWithQueryVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If InsertIfNoneCol > -1 Then
                        CSVColumnsdas.Add("InsertIfQueryRecordsDoNotExist")
                        ReDim CSVValues(CSVValueCounter)
                        InsertIfNoneVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If QueryStringCol > -1 Then
                        CSVColumnsdas.Add("QueryString")
                        ReDim CSVValues(CSVValueCounter)
                        QueryStringVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If UseTagQueryCol > -1 Then
                        CSVColumnsdas.Add("UseTagValueForQueryString")
                        ReDim CSVValues(CSVValueCounter)
                        UseTagQueryVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TagQueryCol > -1 Then
                        CSVColumnsdas.Add("TagForQueryString")
                        ReDim CSVValues(CSVValueCounter)
                        TagQueryVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If CreateTableCol > -1 Then
                        CSVColumnsdas.Add("CreateAndVerifyTable")
                        ReDim CSVValues(CSVValueCounter)
                        CreateTableVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' The port slots have no fallback value. The row pass converts them with
                    ' Convert.ToInt32, and a single unreadable port cell rejects the whole row.
                    If MongoDBPortCol > -1 Then
                        CSVColumnsdas.Add("MongoDBPort")
                        ReDim CSVValues(CSVValueCounter)
                        MongoDBPortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If CassandraPortCol > -1 Then
                        CSVColumnsdas.Add("CassandraPort")
                        ReDim CSVValues(CSVValueCounter)
                        CassandraPortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If PostgreSQLPortCol > -1 Then
                        CSVColumnsdas.Add("PostgreSQLPort")
                        ReDim CSVValues(CSVValueCounter)
                        PostgreSQLPortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If SQLServerPortCol > -1 Then
                        CSVColumnsdas.Add("SQLServerPort")
                        ReDim CSVValues(CSVValueCounter)
                        SQLServerPortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If OraclePortCol > -1 Then
                        CSVColumnsdas.Add("OraclePort")
                        ReDim CSVValues(CSVValueCounter)
                        OraclePortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' OracleUseTNSNamesFile and OracleTNSNamesFolder sit among the ports but are
                    ' passed as text.
                    If OracleTNSFileCol > -1 Then
                        CSVColumnsdas.Add("OracleUseTNSNamesFile")
                        ReDim CSVValues(CSVValueCounter)
                        OracleTNSFileVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If OracleTNSFolderCol > -1 Then
                        CSVColumnsdas.Add("OracleTNSNamesFolder")
                        ReDim CSVValues(CSVValueCounter)
                        OracleTNSFolderVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If MySQLPortCol > -1 Then
                        CSVColumnsdas.Add("mySQLPort")
                        ReDim CSVValues(CSVValueCounter)
                        MySQLPortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If MariaDBPortCol > -1 Then
                        CSVColumnsdas.Add("MariaDBPort")
                        ReDim CSVValues(CSVValueCounter)
                        MariaDBPortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If InfluxDBPortCol > -1 Then
                        CSVColumnsdas.Add("InfluxDBPort")
                        ReDim CSVValues(CSVValueCounter)
                        InfluxDBPortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If InfluxIndexedCol > -1 Then
                        CSVColumnsdas.Add("InfluxDBIndexedFields")
                        ReDim CSVValues(CSVValueCounter)
                        InfluxIndexedVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If InfluxRetentionCol > -1 Then
                        CSVColumnsdas.Add("InfluxDBRetentionTime")
                        ReDim CSVValues(CSVValueCounter)
                        InfluxRetentionVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' CSVOverwriteFile and LogBooleanTrueAs1 sit between the InfluxDB retention
                    ' and version blocks, so their slot numbers depend on which InfluxDB columns
                    ' exist.
                    If OverwriteCSVCol > -1 Then
                        CSVColumnsdas.Add("CSVOverwriteFile")
                        ReDim CSVValues(CSVValueCounter)
                        OverwriteCSVVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If TrueAs1Col > -1 Then
                        CSVColumnsdas.Add("LogBooleanTrueAs1")
                        ReDim CSVValues(CSVValueCounter)
                        TrueAs1Val = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If InfluxVersionCol > -1 Then
                        CSVColumnsdas.Add("InfluxDBVersion")
                        ReDim CSVValues(CSVValueCounter)
                        InfluxVersionVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If InfluxBucketCol > -1 Then
                        CSVColumnsdas.Add("InfluxDBBucket")
                        ReDim CSVValues(CSVValueCounter)
                        InfluxBucketVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If InfluxOrgCol > -1 Then
                        CSVColumnsdas.Add("InfluxDBOrg")
                        ReDim CSVValues(CSVValueCounter)
                        InfluxOrgVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If InfluxUrlCol > -1 Then
                        CSVColumnsdas.Add("InfluxDBUrl")
                        ReDim CSVValues(CSVValueCounter)
                        InfluxUrlVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' InfluxDBToken, like DBPassword and SecretKey, is filled from the group's
                    ' stored value when its cell is blank, so a blank cell keeps the current token
                    ' instead of setting it empty.
                    If InfluxTokenCol > -1 Then
                        CSVColumnsdas.Add("InfluxDBToken")
                        ReDim CSVValues(CSVValueCounter)
                        InfluxTokenVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If ClusterCol > -1 Then
                        CSVColumnsdas.Add("Cluster")
                        ReDim CSVValues(CSVValueCounter)
                        ClusterVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If AccessKeyCol > -1 Then
                        CSVColumnsdas.Add("AccessKey")
                        ReDim CSVValues(CSVValueCounter)
                        AccessKeyVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If SecretKeyCol > -1 Then
                        CSVColumnsdas.Add("SecretKey")
                        ReDim CSVValues(CSVValueCounter)
                        SecretKeyVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' The SSL settings are passed as text with no conversion, and blank cells are
                    ' passed as they are.
                    If EnableSSLCol > -1 Then
                        CSVColumnsdas.Add("EnableSSL")
                        ReDim CSVValues(CSVValueCounter)
                        EnableSSLVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    If SSLCertificateCol > -1 Then
                        CSVColumnsdas.Add("SSLCertificate")
                        ReDim CSVValues(CSVValueCounter)
                        SSLCertificateVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If

                    If SSLKeyCol > -1 Then
                        CSVColumnsdas.Add("SSLKey")
                        ReDim CSVValues(CSVValueCounter)
                        SSLKeyVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If


                    If RedshiftPortCol > -1 Then
                        CSVColumnsdas.Add("RedshiftPort")
                        ReDim CSVValues(CSVValueCounter)
                        RedshiftPortVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If


                    If AmazonRegionCol > -1 Then
                        CSVColumnsdas.Add("AmazonRegion")
                        ReDim CSVValues(CSVValueCounter)
                        AmazonRegionVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If

                    If UrlCol > -1 Then
                        CSVColumnsdas.Add("Url")
                        ReDim CSVValues(CSVValueCounter)
                        UrlVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If
                    ' MongoDBSrv is the last block. After it, CSVValues has CSVValueCounter slots,
                    ' one for each name in CSVColumnsdas.
                    If MongoDBSrvCol > -1 Then
                        CSVColumnsdas.Add("MongoDBSrv")
                        ReDim CSVValues(CSVValueCounter)
                        MongoDBSrvVal = CSVValueCounter
                        CSVValueCounter += 1
                    End If


                Else

                    'Separator delimited format with optional quoted fields
                    ReDim CommaDelimitedRow(-1)
                    ' Here CommaDelimitedRowCount holds the number of characters in the line, not
                    ' the number of fields. The field count is read from CommaDelimitedRow
                    ' afterwards.
                    CommaDelimitedRowCount = DBString0.Length

                    ' Each data row starts with an empty field buffer.
                    CSVColumn = ""
                    ' An empty line yields no fields. The header always has at least one column,
                    ' so a blank line never matches ColumnCount and is reported as a failed row.
                    If CommaDelimitedRowCount > 0 Then
                        ' Data rows are parsed by hand, one character at a time. A field is read
                        ' in quoted mode only when a quote comes right after a separator. In
                        ' quoted mode the separator is kept as text and a doubled quote becomes
                        ' one quote. Example with a comma: Group1,"x,y",5 gives Group1 | x,y | 5,
                        ' and G,"a""b",1 gives G | a"b | 1. Every stored field is trimmed, quoted
                        ' ones included.
                        For CharIndex = 0 To CommaDelimitedRowCount - 1

                            ' A separator always closes the current field. Quoted mode can begin
                            ' only right after a separator, so the first field of a line is never
                            ' read in quoted mode, and a separator inside it splits it.
                            If CStr(DBString0(CharIndex)) = CSVSeparatorChar Then
                                ' The array grows by one slot per stored field. Preserve keeps the
                                ' fields found so far on the line.
                                ReDim Preserve CommaDelimitedRow(CommaDelimitedRow.GetLength(0))
                                ' Trimming happens as each field is stored. Example: "Group1 , 5"
                                ' gives the fields Group1 and 5.
                                CommaDelimitedRow(CommaDelimitedRow.GetLength(0) - 1) = CSVColumn.Trim
                                CSVColumn = ""
                                ' Quoted mode starts only when the quote is the very next
                                ' character and at least one more character follows it. A space
                                ' between the separator and the quote leaves the field unquoted.
                                ' AndAlso makes the length check run before the character is read,
                                ' so the index stays inside the line.
                                If CharIndex + 2 < CommaDelimitedRowCount AndAlso DBString0(CharIndex + 1) = """"c Then
                                    ' This skips the separator and the opening quote, so CharIndex
                                    ' now points at the first character inside the quotes.
                                    CharIndex += 2
                                    ' The opening quote counts as 1. The closing quote therefore
                                    ' makes the count even, and each doubled quote inside adds 2,
                                    ' which keeps the count's parity unchanged.
                                    QuoteCount = 1
                                    ' The flag is declared inside the quoted branch, so it starts
                                    ' False for every quoted field.
                                    Dim DoubleQuotesAreEscaped As Boolean = False
                                    ' The inner loop may run to the end of the line. It leaves
                                    ' early only at a closing quote, either the last character of
                                    ' the line or a quote followed by the separator with an even
                                    ' count.
                                    For InnerIndex = CharIndex To CommaDelimitedRowCount - 1
                                        If DBString0(InnerIndex) = """"c Then
                                            QuoteCount += 1
                                            ' A quote in the last position closes the last field,
                                            ' whatever the count. This is also how an empty last
                                            ' field survives: a,b,"" gives three fields a | b |
                                            ' (empty), while a,b, gives only two.
                                            If InnerIndex = CommaDelimitedRowCount - 1 Then
                                                ReDim Preserve CommaDelimitedRow(CommaDelimitedRow.GetLength(0))
                                                CommaDelimitedRow(CommaDelimitedRow.GetLength(0) - 1) = CSVColumn.Trim
                                                CSVColumn = ""
                                                ' CharIndex is set to the last index, so the outer
                                                ' For ends after its Next and the closing quote is
                                                ' not read a second time.
                                                CharIndex = InnerIndex
                                                Exit For
                                            Else
                                                ' A quote followed by the separator closes the field
                                                ' only when the count is even. A doubled quote right
                                                ' before the closing one is therefore still text:
                                                ' "a""",next gives a" and then next.
                                                If CStr(DBString0(InnerIndex + 1)) = CSVSeparatorChar And QuoteCount Mod 2 = 0 Then
                                                    ReDim Preserve CommaDelimitedRow(CommaDelimitedRow.GetLength(0))
                                                    CommaDelimitedRow(CommaDelimitedRow.GetLength(0) - 1) = CSVColumn.Trim
                                                    CSVColumn = ""
                                                    ' The field is already stored, so the separator is
                                                    ' consumed here. Next then moves past it instead of
                                                    ' letting the separator branch store another field.
                                                    CharIndex = InnerIndex + 1
                                                    Exit For
                                                End If
                                            End If
                                        End If

                                        ' This drops the second quote of a doubled pair, so ""
                                        ' inside a quoted field is stored as a single quote.
                                        If DoubleQuotesAreEscaped Then
                                            DoubleQuotesAreEscaped = False
                                            Continue For
                                        End If

                                        ' Inside quoted mode, separators and quotes that do not
                                        ' close the field are appended as ordinary text.
                                        CSVColumn &= CStr(DBString0(InnerIndex))
                                        ' InnerIndex + 1 always exists here, because a quote in
                                        ' the last position has already left the loop above. When
                                        ' the flag is set, this quote has just been appended, and
                                        ' the next one is skipped at the start of the following
                                        ' pass.
                                        If DBString0(InnerIndex) = """"c AndAlso DBString0(InnerIndex + 1) = """"c Then DoubleQuotesAreEscaped = True
                                    Next
                                    If InnerIndex = CommaDelimitedRowCount - 1 Then CharIndex = InnerIndex
                                End If
                            ElseIf CharIndex > 0 And CharIndex < CommaDelimitedRowCount - 1 Then
                                ' Outside quoted mode, a quote is dropped only when it touches a
                                ' separator on either side, and every other character is kept. The
                                ' first field "Group1" becomes Group1, but a quote in the middle
                                ' of an unquoted value, as in ab"c, is kept.
                                If Not ((CStr(DBString0(CharIndex - 1)) = CSVSeparatorChar Or CStr(DBString0(CharIndex + 1)) = CSVSeparatorChar) And DBString0(CharIndex) = """"c) Then
                                    CSVColumn &= CStr(DBString0(CharIndex))
                                End If
                            Else
                                ' The first and last characters of the line are kept unless they
                                ' are quotes. This strips a quote that opens the first field or
                                ' closes the last one.
                                If DBString0(CharIndex) <> """"c Then
                                    ' This also drops a lone trailing quote. With a comma, the
                                    ' line a," holds only one field, a. The quote after the
                                    ' separator is the last character, so quoted mode does not
                                    ' start, the quote is dropped, and the empty remainder is not
                                    ' stored.
                                    CSVColumn &= CStr(DBString0(CharIndex))
                                End If
                            End If
                        Next
                        ' Text after the last separator is stored only if it is non-empty. A line
                        ' ending in a bare separator therefore has one field fewer than the header
                        ' and is rejected. A trailing space, or a quoted "", keeps that empty
                        ' field and the count matches.
                        If CSVColumn.Length > 0 Then
                            ReDim Preserve CommaDelimitedRow(CommaDelimitedRow.GetLength(0))
                            CommaDelimitedRow(CommaDelimitedRow.GetLength(0) - 1) = CSVColumn.Trim
                            CSVColumn = ""
                        End If
                    End If

                    ' Example with a three-column header: A,1,2 gives 3 and is applied, while A,1
                    ' and A,1,2,3 give 2 and 4 and are rejected. A quoted separator adds no field,
                    ' so A,"1,5",2 gives 3.
                    Dim RowColumnCount As Integer = CommaDelimitedRow.GetLength(0)
                    ' Only data rows are counted, starting at 1, and blank and rejected rows are
                    ' included. The numbers in the error text are therefore positions after the
                    ' header line.
                    RowCounter += 1
                    ' No group is created or changed for a row with the wrong field count. Its
                    ' number is only added to the error list.
                    If RowColumnCount <> ColumnCount Then
                        'All rows must have same number of columns
                        If ErrorMessage = "" Then
                            ' The first row number is written without a separator, so later
                            ' numbers make a list such as 2, 5.
                            ErrorMessage &= RowCounter.ToString
                        Else
                            ' Each path that adds a row number also ends that row's processing, so
                            ' each row number appears in the list at most once.
                            ErrorMessage &= ", " & RowCounter.ToString
                        End If
                    Else

                        ' LogGroupNameCol is always a valid index here. The header check returned
                        ' early otherwise, and this row has exactly as many fields as the header.
                        NewLogGroupName = CommaDelimitedRow(LogGroupNameCol)
                        ' Both are cleared for each row. A group found or added on the previous
                        ' row therefore never stands in for this one when the lookup throws or the
                        ' add does not take effect.
                        NewDB = Nothing
                        DBAdded = False

                        ' A lookup that throws is treated the same as a group that does not exist,
                        ' so the row goes on to the add step.
                        Try
                            ' The lookup uses the trimmed cell text, so spaces around the name in
                            ' the file are not part of it.
                            NewDB = DBs.GetDB(NewLogGroupName)
                        Catch ex As Exception
                            NewDB = Nothing
                        End Try

                        ' A name that appears on two rows is added by the first and updated by the
                        ' second, and the later row's values are applied last. Example: rows
                        ' naming A, B, A give 2 added and 1 updated.
                        If NewDB Is Nothing Then
                            'Add new db
                            SecureAddDB("", "", NewLogGroupName, True, True)
                            ' The group is looked up again because the add counts as successful
                            ' only if the group can now be found by name.
                            NewDB = DBs.GetDB(NewLogGroupName)
                            ' When the add leaves the group unfindable, AddedCount stays unchanged
                            ' and the check that follows lists the row as failed.
                            If NewDB IsNot Nothing Then
                                ' DBAdded keeps this row out of UpdatedCount, so each row is
                                ' counted once.
                                AddedCount += 1
                                DBAdded = True
                            End If
                        End If

                        ' This covers both a failed add and a failed lookup. The row number is
                        ' reported and no parameters are sent for it.
                        If NewDB Is Nothing Then
                            If ErrorMessage = "" Then
                                ErrorMessage &= RowCounter.ToString
                            Else
                                ErrorMessage &= ", " & RowCounter.ToString
                            End If
                        Else

                            'Set the logging group properties
                            If LogGroupNameVal > -1 Then CSVValues(LogGroupNameVal) = CommaDelimitedRow(LogGroupNameCol)
                            ' Every slot created in the header pass is assigned again on every
                            ' accepted row. No value from a previous row is carried into the next
                            ' group.
                            If LogTypeVal > -1 Then CSVValues(LogTypeVal) = CommaDelimitedRow(LogTypeCol)
                            ' The conversion and its 1.0 fallback sit inside one Try, so no
                            ' culture or format error in this cell can reject the row.
                            If LogRateVal > -1 Then
                                Try
                                    'check if the log rate is a string.
                                    If CommaDelimitedRow(LogRateCol).GetType Is GetType(String) Then
                                        ' Only values containing a dot are read with the fixed
                                        ' culture. Values without one, such as 2, are read with
                                        ' the thread's current culture and give 2.0.
                                        If CommaDelimitedRow(LogRateCol).Contains(".") Then
                                            'Use the "en-US" culture so the decimal point is "."
                                            Dim format As IFormatProvider = New Globalization.CultureInfo(1033, True)
                                            ' Example: "1.5" gives 1.5 under any current culture.
                                            ' "1,000.5" also contains a dot and gives 1000.5,
                                            ' because this culture reads the comma as a thousands
                                            ' separator.
                                            CSVValues(LogRateVal) = Convert.ToDouble(CommaDelimitedRow(LogRateCol), format)
                                        Else
                                            ' Without a dot, the current culture decides. "1,5"
                                            ' gives 1.5 where the comma is the decimal mark, but
                                            ' 15 under en-US, where the comma is read as a
                                            ' thousands separator and ignored.
                                            CSVValues(LogRateVal) = Convert.ToDouble(CommaDelimitedRow(LogRateCol))
                                        End If
                                    Else
                                        'else convert to Double
                                        CSVValues(LogRateVal) = Convert.ToDouble(CommaDelimitedRow(LogRateCol))
                                    End If
                                Catch ex As Exception
                                    ' An empty or unreadable rate falls back to 1.0 instead of
                                    ' failing the row. Example: "" and "abc" both become 1.0,
                                    ' while "0.25" becomes 0.25.
                                    CSVValues(LogRateVal) = 1.0
                                End Try
                            End If

                            If UseTagLogRateVal > -1 Then CSVValues(UseTagLogRateVal) = CommaDelimitedRow(UseTagLogRateCol)
                            If TagLogRateVal > -1 Then CSVValues(TagLogRateVal) = CommaDelimitedRow(TagLogRateCol)
                            If SnapshotTimeVal > -1 Then
                                Try

                                    If CommaDelimitedRow(SnapshotTimeCol).GetType Is GetType(String) Then
                                        'Check if it's a floating number so has to be converted to Double
                                        If CommaDelimitedRow(SnapshotTimeCol).Contains(".") Then
                                            'Use the "en-US" culture so the decimal point is "."
                                            Dim format As IFormatProvider = New Globalization.CultureInfo(1033, True)
                                            CSVValues(SnapshotTimeVal) = Convert.ToDouble(CommaDelimitedRow(SnapshotTimeCol), format)
                                        Else
                                            CSVValues(SnapshotTimeVal) = Convert.ToDouble(CommaDelimitedRow(SnapshotTimeCol))
                                        End If
                                    Else
                                        CSVValues(SnapshotTimeVal) = Convert.ToDouble(CommaDelimitedRow(SnapshotTimeCol))
                                    End If


                                Catch ex As Exception
                                    ' Parsing follows the same rules as the logging rate. "1.5"
                                    ' gives 1.5 through the en-US branch, while an empty cell or
                                    ' text gives the fallback.
                                    CSVValues(SnapshotTimeVal) = 60.0 '60 seconds - Default value
                                End Try
                            End If
                            ' Flags like this one are passed as the trimmed cell text, such as
                            ' "True" or "1". Turning that text into the setting is left to the set
                            ' call.
                            If DeviceReadVal > -1 Then CSVValues(DeviceReadVal) = CommaDelimitedRow(DeviceReadCol)
                            If LoggingActiveVal > -1 Then CSVValues(LoggingActiveVal) = CommaDelimitedRow(LoggingActiveCol)
                            If UseTagActivateVal > -1 Then CSVValues(UseTagActivateVal) = CommaDelimitedRow(UseTagActivateCol)
                            If TagActivateVal > -1 Then CSVValues(TagActivateVal) = CommaDelimitedRow(TagActivateCol)
                            If TagEventDrivenVal > -1 Then CSVValues(TagEventDrivenVal) = CommaDelimitedRow(TagEventDrivenCol)
                            If DigitalLogTypeVal > -1 Then CSVValues(DigitalLogTypeVal) = CommaDelimitedRow(DigitalLogTypeCol)
                            If DateTimeFieldVal > -1 Then CSVValues(DateTimeFieldVal) = CommaDelimitedRow(DateTimeFieldCol)
                            If DateTimeHighResVal > -1 Then CSVValues(DateTimeHighResVal) = CommaDelimitedRow(DateTimeHighResCol)
                            If WithTimeZoneVal > -1 Then CSVValues(WithTimeZoneVal) = CommaDelimitedRow(WithTimeZoneCol)
                            If LogWithTimeZoneVal > -1 Then CSVValues(LogWithTimeZoneVal) = CommaDelimitedRow(LogWithTimeZoneCol)
                            If ToUTCVal > -1 Then CSVValues(ToUTCVal) = CommaDelimitedRow(ToUTCCol)
                            If ToLocalTimeVal > -1 Then CSVValues(ToLocalTimeVal) = CommaDelimitedRow(ToLocalTimeCol)
                            If DateFormatVal > -1 Then CSVValues(DateFormatVal) = CommaDelimitedRow(DateFormatCol)
                            If TimeFormatVal > -1 Then CSVValues(TimeFormatVal) = CommaDelimitedRow(TimeFormatCol)
                            If IncludeTimeFieldVal > -1 Then CSVValues(IncludeTimeFieldVal) = CommaDelimitedRow(IncludeTimeFieldCol)
                            If TimeFieldNameVal > -1 Then CSVValues(TimeFieldNameVal) = CommaDelimitedRow(TimeFieldNameCol)
                            If UseMilliFieldVal > -1 Then CSVValues(UseMilliFieldVal) = CommaDelimitedRow(UseMilliFieldCol)
                            If MilliFieldNameVal > -1 Then CSVValues(MilliFieldNameVal) = CommaDelimitedRow(MilliFieldNameCol)
                            If UseMicroFieldVal > -1 Then CSVValues(UseMicroFieldVal) = CommaDelimitedRow(UseMicroFieldCol)
                            If MicroFieldNameVal > -1 Then CSVValues(MicroFieldNameVal) = CommaDelimitedRow(MicroFieldNameCol)
                            If UseNanoFieldVal > -1 Then CSVValues(UseNanoFieldVal) = CommaDelimitedRow(UseNanoFieldCol)
                            If NanoFieldNameVal > -1 Then CSVValues(NanoFieldNameVal) = CommaDelimitedRow(NanoFieldNameCol)
                            If ChangeTagFieldVal > -1 Then CSVValues(ChangeTagFieldVal) = CommaDelimitedRow(ChangeTagFieldCol)
                            If ChangeValueFieldVal > -1 Then CSVValues(ChangeValueFieldVal) = CommaDelimitedRow(ChangeValueFieldCol)
                            If ChangeValueTypeVal > -1 Then CSVValues(ChangeValueTypeVal) = CommaDelimitedRow(ChangeValueTypeCol)
                            If ChangeValueLengthVal > -1 Then CSVValues(ChangeValueLengthVal) = CommaDelimitedRow(ChangeValueLengthCol)
                            If ChangeDeadbandVal > -1 Then CSVValues(ChangeDeadbandVal) = CommaDelimitedRow(ChangeDeadbandCol)
                            If IncrementTimeVal > -1 Then CSVValues(IncrementTimeVal) = CommaDelimitedRow(IncrementTimeCol)
                            If NoTimeStampCheckVal > -1 Then CSVValues(NoTimeStampCheckVal) = CommaDelimitedRow(NoTimeStampCheckCol)
                            If NoBufferNullsVal > -1 Then CSVValues(NoBufferNullsVal) = CommaDelimitedRow(NoBufferNullsCol)
                            If NoBufferOnErrorVal > -1 Then CSVValues(NoBufferOnErrorVal) = CommaDelimitedRow(NoBufferOnErrorCol)
                            If WriteImmediatelyVal > -1 Then CSVValues(WriteImmediatelyVal) = CommaDelimitedRow(WriteImmediatelyCol)
                            If NoBufferOnIndexFailVal > -1 Then CSVValues(NoBufferOnIndexFailVal) = CommaDelimitedRow(NoBufferOnIndexFailCol)
                            If WriteSingleAfterFailVal > -1 Then CSVValues(WriteSingleAfterFailVal) = CommaDelimitedRow(WriteSingleAfterFailCol)
                            If StoredProcedureVal > -1 Then CSVValues(StoredProcedureVal) = CommaDelimitedRow(StoredProcedureCol)
                            If UseAppLockVal > -1 Then CSVValues(UseAppLockVal) = CommaDelimitedRow(UseAppLockCol)
                            If WithTableLockVal > -1 Then CSVValues(WithTableLockVal) = CommaDelimitedRow(WithTableLockCol)
                            If WithFireEventsVal > -1 Then CSVValues(WithFireEventsVal) = CommaDelimitedRow(WithFireEventsCol)
                            ' The integer settings below fall back to a fixed value instead of
                            ' failing the row. Convert.ToInt32 rejects fractions, empty text and
                            ' out-of-range numbers. "2.5", "" and "99999999999" therefore all take
                            ' the fallback, which is 0 here.
                            If BatchSizeVal > -1 Then
                                Try
                                    ' Convert.ToInt32 parses with the current culture and accepts
                                    ' a leading sign. "+5" gives 5 and "-5" passes as -5, while
                                    ' "1,000" throws and takes the fallback.
                                    CSVValues(BatchSizeVal) = Convert.ToInt32(CommaDelimitedRow(BatchSizeCol))
                                Catch
                                    CSVValues(BatchSizeVal) = 0
                                End Try
                            End If
                            ' The fallback for both timeouts is 30.
                            If BulkCopyTimeoutVal > -1 Then
                                ' Both timeouts are read from the trimmed cell, so "30" and "030"
                                ' both give 30, while a blank cell gives the fallback.
                                Try
                                    CSVValues(BulkCopyTimeoutVal) = Convert.ToInt32(CommaDelimitedRow(BulkCopyTimeoutCol))
                                Catch
                                    CSVValues(BulkCopyTimeoutVal) = 30
                                End Try
                            End If
                            If InsertTimeoutVal > -1 Then
                                Try
                                    CSVValues(InsertTimeoutVal) = Convert.ToInt32(CommaDelimitedRow(InsertTimeoutCol))
                                Catch
                                    CSVValues(InsertTimeoutVal) = 30
                                End Try
                            End If
                            ' An unreadable retry count becomes 3.
                            If RetriesVal > -1 Then
                                Try
                                    CSVValues(RetriesVal) = Convert.ToInt32(CommaDelimitedRow(RetriesCol))
                                Catch
                                    CSVValues(RetriesVal) = 3
                                End Try
                            End If
                            ' A blank or fractional cell here, and in the next two settings, falls
                            ' back instead of rejecting the row: 60 for the reconnect time, 1 for
                            ' the retry wait time and 10 for the bulk write record count.
                            If ReconnectTimeVal > -1 Then
                                Try
                                    CSVValues(ReconnectTimeVal) = Convert.ToInt32(CommaDelimitedRow(ReconnectTimeCol))
                                Catch
                                    CSVValues(ReconnectTimeVal) = 60
                                End Try
                            End If
                            If RetryWaitTimeVal > -1 Then
                                Try
                                    CSVValues(RetryWaitTimeVal) = Convert.ToInt32(CommaDelimitedRow(RetryWaitTimeCol))
                                Catch
                                    CSVValues(RetryWaitTimeVal) = 1
                                End Try
                            End If
                            If BulkWriteRecordsVal > -1 Then
                                Try
                                    CSVValues(BulkWriteRecordsVal) = Convert.ToInt32(CommaDelimitedRow(BulkWriteRecordsCol))
                                Catch
                                    CSVValues(BulkWriteRecordsVal) = 10
                                End Try
                            End If
                            ' Only whole hours are accepted. "5.5" takes the fallback 0 rather
                            ' than 5.
                            If OffsetHoursVal > -1 Then
                                Try
                                    CSVValues(OffsetHoursVal) = Convert.ToInt32(CommaDelimitedRow(OffsetHoursCol))
                                Catch
                                    CSVValues(OffsetHoursVal) = 0
                                End Try
                            End If
                            If PrimaryIndexVal > -1 Then CSVValues(PrimaryIndexVal) = CommaDelimitedRow(PrimaryIndexCol)
                            If KeepItemsOnScanVal > -1 Then CSVValues(KeepItemsOnScanVal) = CommaDelimitedRow(KeepItemsOnScanCol)
                            If NoInitialValuesVal > -1 Then CSVValues(NoInitialValuesVal) = CommaDelimitedRow(NoInitialValuesCol)
                            If NoNullValuesVal > -1 Then CSVValues(NoNullValuesVal) = CommaDelimitedRow(NoNullValuesCol)
                            If OnlyOneRecordVal > -1 Then CSVValues(OnlyOneRecordVal) = CommaDelimitedRow(OnlyOneRecordCol)


                            If TimeOfDayVal > -1 Then
                                Try
                                    ' The value is read as h, h:m or h:m:s, and any parts after
                                    ' the third are ignored. Example: "6:30" gives 06:30:00, and
                                    ' "7" gives 07:00:00.
                                    TimeParts = CommaDelimitedRow(TimeOfDayCol).Split(":")
                                    TimeHours = 0
                                    TimeMinutes = 0
                                    TimeSeconds = 0
                                    ' Each part is converted on its own. Any part that is not a
                                    ' whole number, an empty cell included, sends the whole value
                                    ' to midnight through the Catch.
                                    If TimeParts.GetLength(0) > 0 Then TimeHours = Convert.ToInt32(TimeParts(0))
                                    If TimeParts.GetLength(0) > 1 Then TimeMinutes = Convert.ToInt32(TimeParts(1))
                                    If TimeParts.GetLength(0) > 2 Then TimeSeconds = Convert.ToInt32(TimeParts(2))
                                    ' The parts are added without range limits. "25:90" gives 1
                                    ' day 02:30:00, and "0:0:3600" gives 01:00:00.
                                    TimeOfDaySpan = System.TimeSpan.FromHours(TimeHours)
                                    TimeOfDaySpan = TimeOfDaySpan.Add(System.TimeSpan.FromMinutes(TimeMinutes))
                                    TimeOfDaySpan = TimeOfDaySpan.Add(System.TimeSpan.FromSeconds(TimeSeconds))
                                Catch ex As Exception
                                    TimeOfDaySpan = System.TimeSpan.FromHours(0)
                                End Try
                                ' The value is stored as a TimeSpan, not as the original text, and
                                ' midnight is used when parsing failed.
                                CSVValues(TimeOfDayVal) = TimeOfDaySpan
                            End If

                            If PreviousDayVal > -1 Then CSVValues(PreviousDayVal) = CommaDelimitedRow(PreviousDayCol)
                            If RemoveOldDataVal > -1 Then CSVValues(RemoveOldDataVal) = CommaDelimitedRow(RemoveOldDataCol)
                            ' An unreadable number of days becomes 90, and the same applies to the
                            ' CSV file days below.
                            If RemoveOldDataDaysVal > -1 Then
                                Try
                                    CSVValues(RemoveOldDataDaysVal) = Convert.ToInt32(CommaDelimitedRow(RemoveOldDataDaysCol))
                                Catch ex As Exception
                                    CSVValues(RemoveOldDataDaysVal) = 90
                                End Try
                            End If
                            If RemoveOldCSVVal > -1 Then CSVValues(RemoveOldCSVVal) = CommaDelimitedRow(RemoveOldCSVCol)
                            If RemoveOldCSVDaysVal > -1 Then
                                Try
                                    CSVValues(RemoveOldCSVDaysVal) = Convert.ToInt32(CommaDelimitedRow(RemoveOldCSVDaysCol))
                                Catch ex As Exception
                                    CSVValues(RemoveOldCSVDaysVal) = 90
                                End Try
                            End If

                            If LogToDBVal > -1 Then CSVValues(LogToDBVal) = CommaDelimitedRow(LogToDBCol)
                            If DBProviderVal > -1 Then CSVValues(DBProviderVal) = CommaDelimitedRow(DBProviderCol)
                            If DBServerVal > -1 Then CSVValues(DBServerVal) = CommaDelimitedRow(DBServerCol)
                            If UseTagDBServerVal > -1 Then CSVValues(UseTagDBServerVal) = CommaDelimitedRow(UseTagDBServerCol)
                            If TagDBServerVal > -1 Then CSVValues(TagDBServerVal) = CommaDelimitedRow(TagDBServerCol)
                            If DatabaseNameVal > -1 Then CSVValues(DatabaseNameVal) = CommaDelimitedRow(DatabaseNameCol)
                            If UseTagDatabaseVal > -1 Then CSVValues(UseTagDatabaseVal) = CommaDelimitedRow(UseTagDatabaseCol)
                            If TagDatabaseVal > -1 Then CSVValues(TagDatabaseVal) = CommaDelimitedRow(TagDatabaseCol)
                            If TableNameVal > -1 Then CSVValues(TableNameVal) = CommaDelimitedRow(TableNameCol)
                            If UseTagTableVal > -1 Then CSVValues(UseTagTableVal) = CommaDelimitedRow(UseTagTableCol)
                            If TagTableVal > -1 Then CSVValues(TagTableVal) = CommaDelimitedRow(TagTableCol)
                            If WinNTAuthVal > -1 Then CSVValues(WinNTAuthVal) = CommaDelimitedRow(WinNTAuthCol)
                            If TrustCertificateVal > -1 Then CSVValues(TrustCertificateVal) = CommaDelimitedRow(TrustCertificateCol)
                            If MySQLSSLModeVal > -1 Then CSVValues(MySQLSSLModeVal) = CommaDelimitedRow(MySQLSSLModeCol)
                            ' Unlike the timeouts above, this value is passed on as the text from
                            ' the cell, without conversion.
                            If ConnectTimeoutVal > -1 Then CSVValues(ConnectTimeoutVal) = CommaDelimitedRow(ConnectTimeoutCol)
                            ' The user name has no blank-keeping rule, so a blank cell sends an
                            ' empty user name, unlike the password, token and secret key.
                            If DBUserNameVal > -1 Then CSVValues(DBUserNameVal) = CommaDelimitedRow(DBUserNameCol)
                            If DBPasswordVal > -1 Then
                                'Keep the existing password when the column is blank
                                If CommaDelimitedRow(DBPasswordCol) = "" Then
                                    ' The DBPassword parameter is sent for every row once the
                                    ' column exists. Without this branch, a blank cell would send
                                    ' an empty password. For a group created in this same row, the
                                    ' value is whatever NewDB.DBPassword holds right after the
                                    ' add.
                                    CSVValues(DBPasswordVal) = NewDB.DBPassword
                                Else
                                    ' A non-blank cell replaces the stored password.
                                    CSVValues(DBPasswordVal) = CommaDelimitedRow(DBPasswordCol)
                                End If
                            End If
                            If LogToCSVVal > -1 Then CSVValues(LogToCSVVal) = CommaDelimitedRow(LogToCSVCol)
                            If AppendYearVal > -1 Then CSVValues(AppendYearVal) = CommaDelimitedRow(AppendYearCol)
                            If AppendMonthVal > -1 Then CSVValues(AppendMonthVal) = CommaDelimitedRow(AppendMonthCol)
                            If AppendDayVal > -1 Then CSVValues(AppendDayVal) = CommaDelimitedRow(AppendDayCol)
                            If AppendDateVal > -1 Then CSVValues(AppendDateVal) = CommaDelimitedRow(AppendDateCol)
                            If AppendHourVal > -1 Then CSVValues(AppendHourVal) = CommaDelimitedRow(AppendHourCol)
                            If AppendMinuteVal > -1 Then CSVValues(AppendMinuteVal) = CommaDelimitedRow(AppendMinuteCol)
                            If CSVHeaderVal > -1 Then CSVValues(CSVHeaderVal) = CommaDelimitedRow(CSVHeaderCol)
                            If CSVExtensionVal > -1 Then CSVValues(CSVExtensionVal) = CommaDelimitedRow(CSVExtensionCol)
                            If CSVPathVal > -1 Then CSVValues(CSVPathVal) = CommaDelimitedRow(CSVPathCol)
                            If UseTagCSVPathVal > -1 Then CSVValues(UseTagCSVPathVal) = CommaDelimitedRow(UseTagCSVPathCol)
                            If TagCSVPathVal > -1 Then CSVValues(TagCSVPathVal) = CommaDelimitedRow(TagCSVPathCol)
                            If CSVFileNameVal > -1 Then CSVValues(CSVFileNameVal) = CommaDelimitedRow(CSVFileNameCol)
                            If UseTagCSVFileVal > -1 Then CSVValues(UseTagCSVFileVal) = CommaDelimitedRow(UseTagCSVFileCol)
                            If TagCSVFileVal > -1 Then CSVValues(TagCSVFileVal) = CommaDelimitedRow(TagCSVFileCol)
                            ' This is the group's own separator setting, passed on as a value.
                            ' Parsing of this file always uses the separator taken from the
                            ' header.
                            If SeparatorVal > -1 Then CSVValues(SeparatorVal) = CommaDelimitedRow(SeparatorCol)
                            If UseTagConfirmVal > -1 Then CSVValues(UseTagConfirmVal) = CommaDelimitedRow(UseTagConfirmCol)
                            If TagConfirmVal > -1 Then CSVValues(TagConfirmVal) = CommaDelimitedRow(TagConfirmCol)
                            If UseTagErrorsVal > -1 Then CSVValues(UseTagErrorsVal) = CommaDelimitedRow(UseTagErrorsCol)
                            If TagErrorsVal > -1 Then CSVValues(TagErrorsVal) = CommaDelimitedRow(TagErrorsCol)
                            If ConfirmOnBufferVal > -1 Then CSVValues(ConfirmOnBufferVal) = CommaDelimitedRow(ConfirmOnBufferCol)

                            If ParallelVal > -1 Then CSVValues(ParallelVal) = CommaDelimitedRow(ParallelCol)

                            If UseDateAndTimeVal > -1 Then CSVValues(UseDateAndTimeVal) = CommaDelimitedRow(UseDateAndTimeCol)
                            If UpdateWithQueryVal > -1 Then CSVValues(UpdateWithQueryVal) = CommaDelimitedRow(UpdateWithQueryCol)
                            If InsertIfNoneVal > -1 Then CSVValues(InsertIfNoneVal) = CommaDelimitedRow(InsertIfNoneCol)
                            If QueryStringVal > -1 Then CSVValues(QueryStringVal) = CommaDelimitedRow(QueryStringCol)
                            If UseTagQueryVal > -1 Then CSVValues(UseTagQueryVal) = CommaDelimitedRow(UseTagQueryCol)
                            If TagQueryVal > -1 Then CSVValues(TagQueryVal) = CommaDelimitedRow(TagQueryCol)
                            If CreateTableVal > -1 Then CSVValues(CreateTableVal) = CommaDelimitedRow(CreateTableCol)
                            ' PortCellInvalid is the only conversion failure that rejects a row,
                            ' since every other numeric setting has a fallback. Either of the two
                            ' Try blocks below can set it.
                            Dim PortCellInvalid As Boolean = False
                            Try
                                ' All these port conversions share one Try. The first failing cell
                                ' jumps to the Catch, and the ports after it are not converted,
                                ' which costs nothing because the row is then rejected. Example: a
                                ' blank MongoDB Port cell makes Convert.ToInt32("") throw and
                                ' rejects the row, whatever provider the row names.
                                If MongoDBPortVal > -1 Then CSVValues(MongoDBPortVal) = Convert.ToInt32(CommaDelimitedRow(MongoDBPortCol))
                                If CassandraPortVal > -1 Then CSVValues(CassandraPortVal) = Convert.ToInt32(CommaDelimitedRow(CassandraPortCol))
                                If PostgreSQLPortVal > -1 Then CSVValues(PostgreSQLPortVal) = Convert.ToInt32(CommaDelimitedRow(PostgreSQLPortCol))
                                If SQLServerPortVal > -1 Then CSVValues(SQLServerPortVal) = Convert.ToInt32(CommaDelimitedRow(SQLServerPortCol))
                                If OraclePortVal > -1 Then CSVValues(OraclePortVal) = Convert.ToInt32(CommaDelimitedRow(OraclePortCol))
                                ' The two Oracle TNS settings are text, but because they sit
                                ' inside this Try they are assigned only when every port before
                                ' them converted.
                                If OracleTNSFileVal > -1 Then CSVValues(OracleTNSFileVal) = CommaDelimitedRow(OracleTNSFileCol)
                                If OracleTNSFolderVal > -1 Then CSVValues(OracleTNSFolderVal) = CommaDelimitedRow(OracleTNSFolderCol)
                                If MySQLPortVal > -1 Then CSVValues(MySQLPortVal) = Convert.ToInt32(CommaDelimitedRow(MySQLPortCol))
                                If MariaDBPortVal > -1 Then CSVValues(MariaDBPortVal) = Convert.ToInt32(CommaDelimitedRow(MariaDBPortCol))
                                If InfluxDBPortVal > -1 Then CSVValues(InfluxDBPortVal) = Convert.ToInt32(CommaDelimitedRow(InfluxDBPortCol))
                            Catch ex As Exception
                                PortCellInvalid = True
                            End Try
                            If InfluxIndexedVal > -1 Then CSVValues(InfluxIndexedVal) = CommaDelimitedRow(InfluxIndexedCol)
                            If InfluxRetentionVal > -1 Then CSVValues(InfluxRetentionVal) = CommaDelimitedRow(InfluxRetentionCol)


                            If OverwriteCSVVal > -1 Then CSVValues(OverwriteCSVVal) = CommaDelimitedRow(OverwriteCSVCol)
                            If TrueAs1Val > -1 Then CSVValues(TrueAs1Val) = CommaDelimitedRow(TrueAs1Col)

                            If InfluxVersionVal > -1 Then CSVValues(InfluxVersionVal) = CommaDelimitedRow(InfluxVersionCol)
                            If InfluxBucketVal > -1 Then CSVValues(InfluxBucketVal) = CommaDelimitedRow(InfluxBucketCol)
                            If InfluxOrgVal > -1 Then CSVValues(InfluxOrgVal) = CommaDelimitedRow(InfluxOrgCol)
                            If InfluxUrlVal > -1 Then CSVValues(InfluxUrlVal) = CommaDelimitedRow(InfluxUrlCol)
                            If InfluxTokenVal > -1 Then
                                'Keep the existing value when the column is blank, as for the password
                                If CommaDelimitedRow(InfluxTokenCol) = "" Then
                                    ' For a group created on this row, this is the token the new
                                    ' group holds straight after the add.
                                    CSVValues(InfluxTokenVal) = NewDB.InfluxDBToken
                                Else
                                    CSVValues(InfluxTokenVal) = CommaDelimitedRow(InfluxTokenCol)
                                End If
                            End If
                            If ClusterVal > -1 Then CSVValues(ClusterVal) = CommaDelimitedRow(ClusterCol)
                            If AccessKeyVal > -1 Then CSVValues(AccessKeyVal) = CommaDelimitedRow(AccessKeyCol)
                            If SecretKeyVal > -1 Then
                                'Keep the existing value when the column is blank, as for the password
                                If CommaDelimitedRow(SecretKeyCol) = "" Then
                                    ' The same rule keeps the stored SecretKey when its cell is
                                    ' blank, so only a non-blank cell changes the key.
                                    CSVValues(SecretKeyVal) = NewDB.SecretKey
                                Else
                                    CSVValues(SecretKeyVal) = CommaDelimitedRow(SecretKeyCol)
                                End If
                            End If

                            ' Unlike the secret key above, the SSL certificate and key cells are
                            ' sent even when blank, so a blank SSL Key cell sends an empty value.
                            If EnableSSLVal > -1 Then CSVValues(EnableSSLVal) = CommaDelimitedRow(EnableSSLCol)
                            If SSLCertificateVal > -1 Then CSVValues(SSLCertificateVal) = CommaDelimitedRow(SSLCertificateCol)
                            If SSLKeyVal > -1 Then CSVValues(SSLKeyVal) = CommaDelimitedRow(SSLKeyCol)

                            Try
                                ' The Redshift port is converted in its own Try but sets the same
                                ' flag, so it rejects the row in the same way.
                                If RedshiftPortVal > -1 Then CSVValues(RedshiftPortVal) = Convert.ToInt32(CommaDelimitedRow(RedshiftPortCol))
                            Catch ex As Exception
                                PortCellInvalid = True
                            End Try
                            If AmazonRegionVal > -1 Then CSVValues(AmazonRegionVal) = CommaDelimitedRow(AmazonRegionCol)

                            If UrlVal > -1 Then CSVValues(UrlVal) = CommaDelimitedRow(UrlCol)

                            ' This is the last slot filled. At this point every slot created in
                            ' the header pass holds this row's value, unless a port conversion
                            ' failed, in which case the row is rejected below.
                            If MongoDBSrvVal > -1 Then CSVValues(MongoDBSrvVal) = CommaDelimitedRow(MongoDBSrvCol)

                            'Apply the logging group properties
                            If PortCellInvalid Then
                                ' A row rejected here has already been found or added, but none of
                                ' its values is sent. An existing group keeps all its settings,
                                ' and a group just added keeps the ones it was created with.
                                If ErrorMessage = "" Then
                                    ErrorMessage &= RowCounter.ToString
                                Else
                                    ErrorMessage &= ", " & RowCounter.ToString
                                End If
                            Else
                                ' Adding is False, and with localMasterOverride True
                                ' SecureSetDB_Parameter_Values checks no rights, so the blank
                                ' credentials are never validated. Version 1 and CallDirectly True
                                ' are passed on. The returned array is not inspected, so
                                ' UpdatedCount and the error list do not depend on what this call
                                ' reports.
                                SecureSetDB_Parameter_Values("", "", CSVColumnsdas.ToArray, CSVValues, NewLogGroupName, 1, False, True, True)

                                ' The parameter names and values have just been sent together for this
                                ' group, matched by index. A group that existed before this row counts
                                ' as updated; one created by this row counts only as added.
                                If Not DBAdded Then UpdatedCount += 1
                            End If


                        End If


                    End If

                End If

            Next

        End If


        ' Example: 2 added and 3 updated give "2 Logging Groups Added " and "3 Logging Groups
        ' Updated" on two lines. This text replaces the initial ReturnMessage on every path that
        ' reaches here.
        ReturnMessage = AddedCount.ToString & " Logging Groups Added " & vbCrLf & UpdatedCount.ToString & " Logging Groups Updated"

        ' A single rejected row makes the status Error, even though all other rows were applied
        ' and are not undone.
        If ErrorMessage = "" Then
            ' Success needs only an empty error list. Example: a header and two valid rows for new
            ' groups give Success with 2 added and 0 updated.
            Result(0) = "Success"
            Result(1) = ReturnMessage
            Return Result
        Else
            ' The status is Error as soon as any row failed. The counts still cover every row
            ' applied before and after the failed one.
            Result(0) = "Error"
            ' Row numbers follow the colon with no space. Example: rows 2 and 5 failing give
            ' "Errors in Rows:2, 5", followed by the added and updated counts.
            Result(1) = "Errors in Rows:" & ErrorMessage & vbCrLf & ReturnMessage
            Return Result

        End If


    End Function

End Class
