' Adds read-only views of the configured alarm table to ClassAlarmDB: a schema check, recent rows,
' history rows and an analytics summary. Each public entry point runs the same guard checks
' (logging enabled, names not tag-driven, provider supported, table set) and returns an anonymous
' object with a status and message instead of throwing. Rows come either from DBConnectionTester
' or through the history reader. The history reader path packs every connection and filter setting
' into one positional Object array, runs ClassReadAlarmDB or ClassReadAlarmDB_45, and unpacks the
' flat result into dictionaries keyed by HistoryReaderFields. It normalizes booleans and dates and
' orders the rows oldest first.
Imports System.Threading
Imports MongoDB.Bson

Partial Class ClassAlarmDB

    ' Reads the alarm rows of the configured table between fromTime and toTime through the history reader,
    ' optionally filtered to one group and a priority range, ordered oldest first.
    Private Function ReadAlarmRecordsThroughHistoryReader(fromTime As Date, toTime As Date, group As String,
                                                          minPriority As Integer?, maxPriority As Integer?,
                                                          maxRecords As Integer) As List(Of Dictionary(Of String, Object))
        ' A zero or negative cap means no cap; the value ends up in buff(32).
        If maxRecords <= 0 Then maxRecords = Integer.MaxValue

        ' ResolveDBPort returns 0 for MongoDB, Cassandra, InfluxDB and Redshift, so those four
        ' take their own port field here; dbPort therefore always holds the configured provider's
        ' port.
        Dim dbPort As Integer = ResolveDBPort()
        Select Case m_DBProvider
            Case DBProviderTypes.MongoDB : dbPort = m_MongoDBPort
            Case DBProviderTypes.Cassandra : dbPort = m_CassandraPort
            Case DBProviderTypes.InfluxDB : dbPort = m_InfluxDBPort
            Case DBProviderTypes.Redshift : dbPort = m_RedshiftPort
        End Select

        ' The array has 52 slots, indexes 0 to 51, and each setting is identified only by its
        ' index, so no slot may move. Slot 2 gets a fresh Guid suffix on every call, so no two
        ' reads share that name.
        Dim buff(51) As Object
        buff(0) = 4
        buff(1) = 1
        buff(2) = "AlarmAnalytics" & Guid.NewGuid().ToString()
        buff(3) = "" : buff(4) = False : buff(5) = "" : buff(6) = "" : buff(7) = True
        buff(8) = CInt(m_DBProvider)
        buff(9) = m_DBServerName : buff(10) = m_DatabaseName : buff(11) = m_TableName
        buff(12) = m_UseWinNTAuthentication : buff(13) = m_DBUserName : buff(14) = m_DBPassword
        buff(15) = 0
        ' Formatting with OASDataLog.SQLDateFormat and the invariant culture keeps the time text
        ' independent of the machine's regional settings.
        buff(16) = fromTime.ToString(OASDataLog.SQLDateFormat, Globalization.CultureInfo.InvariantCulture)
        buff(17) = toTime.ToString(OASDataLog.SQLDateFormat, Globalization.CultureInfo.InvariantCulture)
        buff(18) = 6
        ' A blank or whitespace group sends Nothing, so no group filter applies; otherwise the
        ' reader gets a one-element array holding the trimmed name.
        buff(19) = If(String.IsNullOrWhiteSpace(group), Nothing, New String(0) {group.Trim()})
        ' Missing priority bounds widen to Integer.MinValue and Integer.MaxValue, so an open side
        ' accepts every priority.
        buff(20) = If(minPriority.HasValue, minPriority.Value, Integer.MinValue)
        buff(21) = If(maxPriority.HasValue, maxPriority.Value, Integer.MaxValue)
        buff(22) = Nothing
        buff(23) = True : buff(24) = True : buff(25) = True : buff(26) = True : buff(27) = True
        buff(28) = m_MongoDBPort : buff(29) = m_CassandraPort : buff(30) = m_PostgreSQLPort
        buff(31) = dbPort : buff(32) = maxRecords : buff(33) = 0
        buff(34) = m_OracleUseTNSNamesFile : buff(35) = m_OracleTNSNamesFolder : buff(36) = m_MongoDBSrv
        buff(37) = m_EnableSSL : buff(38) = m_SSLCertificate : buff(39) = m_SSLKey : buff(40) = CInt(m_MySQLSSLMode)
        buff(41) = m_TrustServerCertificate : buff(42) = m_InfluxDBVersion.ToString() : buff(43) = m_InfluxDBUrl
        buff(44) = m_InfluxDBToken : buff(45) = m_InfluxDBBucket : buff(46) = m_InfluxDBOrg
        buff(47) = m_Url : buff(48) = m_SecretKey : buff(49) = m_Cluster : buff(50) = m_AccessKey : buff(51) = m_AmazonRegion

        Dim data As Object()
        ' The Oracle reader is polled every 50 ms until DataReady or a deadline of the connect
        ' timeout (30 when unset) plus 30 seconds. For example, m_ConnectTimeout 15 allows 45 s
        ' and 0 allows 60 s. On timeout data stays Nothing and the method returns an empty list.
        ' Done is called in both cases, but CloseConnection only when data arrived.
        If m_DBProvider = DBProviderTypes.Oracle Then
            Dim oracleAsync As New ClassReadAlarmDB(buff)
            Dim deadline As Date = Date.UtcNow.AddSeconds(If(m_ConnectTimeout > 0, m_ConnectTimeout, 30) + 30)
            Do While Not oracleAsync.DataReady AndAlso Date.UtcNow < deadline
                Thread.Sleep(50)
            Loop
            data = If(oracleAsync.DataReady, oracleAsync.ResultData, Nothing)
            oracleAsync.Done()
            If oracleAsync.DataReady Then oracleAsync.CloseConnection()
        Else
            ' For every other provider, ResultData is read straight after construction, with no
            ' wait loop.
            data = (New ClassReadAlarmDB_45(buff)).ResultData
        End If

        Dim records As New List(Of Dictionary(Of String, Object))()
        ' The rows follow a 6-element header; data(3) holds the row count.
        If data Is Nothing OrElse data.Length < 6 Then
            Return records
        End If

        ' Each row takes HistoryReaderFields.Length + 2 slots, and only the first
        ' HistoryReaderFields.Length of them are read. For example, with 10 fields, row 2 starts
        ' at 6 + 2 × 12 = 30.
        Dim rowcount As Integer = CInt(data(3))
        Dim columnsPerRow As Integer = HistoryReaderFields.Length + 2
        For i As Integer = 0 To rowcount - 1
            Dim rowBase As Integer = 6 + i * columnsPerRow
            ' Stops before indexing past the array when data(3) claims more rows than the array
            ' holds.
            If rowBase + HistoryReaderFields.Length > data.Length Then Exit For
            Dim first As String = CStr(If(data(rowBase), ""))
            If first = "MaxRecordsExceeded" Then Continue For    ' placeholder, not a real alarm record
            Dim row As New Dictionary(Of String, Object)()
            For c As Integer = 0 To HistoryReaderFields.Length - 1
                Dim v As Object = data(rowBase + c)
                ' MongoDB values arrive as BsonValue; mapping them to .NET values first lets the
                ' boolean and date normalizers see plain types.
                If TypeOf v Is BsonValue Then v = BsonTypeMapper.MapToDotNetValue(CType(v, BsonValue))
                Select Case HistoryReaderFields(c)
                    Case "Active", "Acked" : v = HistoryReaderBoolean(v)
                    Case "AlarmDateTime", "ClearedDateTime", "AckedDateTime" : v = HistoryReaderDate(v)
                End Select
                row(HistoryReaderFields(c)) = v
            Next
            records.Add(row)
        Next

        ' Order oldest -> newest regardless of the reader.
        Dim ordered = records.Select(Function(r, idx) New With {.Row = r, .Index = idx}).OrderBy(Function(x)
                                                                                                  Return If(TypeOf x.Row("AlarmDateTime") Is Date,
                                                                                                            CDate(x.Row("AlarmDateTime")), Date.MaxValue)
                                                                                              End Function).ThenBy(Function(x) x.Index)
        Return ordered.Select(Function(x) x.Row).ToList()
    End Function

    ''' <summary>Normalize a just-read boolean: "1"/"true" becomes True, "0"/"false" becomes False,
    ''' a number becomes True when it isn't 0. Anything else is returned as-is.</summary>
    Private Shared Function HistoryReaderBoolean(v As Object) As Object
        ' Nothing and real Booleans pass through untouched.
        If v Is Nothing OrElse TypeOf v Is Boolean Then Return v
        If TypeOf v Is String Then
            ' The text is trimmed and compared case-insensitively, so " TRUE " gives True. Other
            ' text, such as "yes", comes back as the original string.
            Dim s As String = CStr(v).Trim()
            If s = "1" OrElse String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) Then
                Return True
            ElseIf s = "0" OrElse String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then
                Return False
            Else
                Return v
            End If
        End If
        Try
            Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture) <> 0
        Catch
            Return v
        End Try
    End Function

    ''' <summary>Normalize a just-read date/time to the current UTC/local timestamping preference;
    ''' a value that isn't a date and can't be parsed as one is returned as-is.</summary>
    Private Shared Function HistoryReaderDate(v As Object) As Object
        Dim dt As Date
        If TypeOf v Is Date Then
            dt = CDate(v)
        ElseIf TypeOf v Is DateTimeOffset Then
            ' A DateTimeOffset becomes its UTC instant with Kind Utc, so the step below may still
            ' shift it to local time.
            dt = CType(v, DateTimeOffset).UtcDateTime
        ElseIf TypeOf v Is String AndAlso CStr(v).Trim() <> "" Then
            ' An unparseable string comes back as is. A parsed string without an offset usually
            ' gets Kind Unspecified, which neither conversion below touches.
            If Not Date.TryParse(CStr(v), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then Return v
        Else
            Return v
        End If
        ' Only a mismatched Kind is converted: Local becomes UTC when timestamps are UTC, and Utc
        ' becomes Local otherwise. Unspecified values keep their clock value.
        If ModuleCommon.TimeStampIsUTC AndAlso dt.Kind = DateTimeKind.Local Then Return dt.ToUniversalTime
        If Not ModuleCommon.TimeStampIsUTC AndAlso dt.Kind = DateTimeKind.Utc Then Return dt.ToLocalTime
        Return dt
    End Function

    ''' <summary>Fetch the most recent alarm rows through the history reader for the
    ''' configured DB/table, as display text, newest first.</summary>
    Private Function ReadRecentRowsThroughHistoryReader(limit As Integer) As List(Of Dictionary(Of String, Object))
        ' The window is anchored on a now that follows the same TimeStampIsUTC setting
        ' HistoryReaderDate applies to the rows.
        Dim now As Date = If(ModuleCommon.TimeStampIsUTC, Date.UtcNow, Date.Now)
        Dim rows As New List(Of Dictionary(Of String, Object))()
        ' Tries ever wider windows ending one day ahead of now: the last 1 day, 31 days, then 3653
        ' days. It stops at the first window with at least limit rows. Each pass is a full re-read
        ' with no cap, not an addition. If even the widest window has fewer rows, those rows are
        ' used.
        For Each span As Integer In {1, 31, 3653}
            rows = ReadAlarmRecordsThroughHistoryReader(now.AddDays(-span), now.AddDays(1),
                                                        "", Nothing, Nothing, Integer.MaxValue)
            If rows.Count >= limit Then Exit For
        Next
        ' The reader returns rows oldest first, so reversing puts the newest first before
        ' trimming. For example, 40 rows with limit 25 keep the 25 newest.
        rows.Reverse()
        If rows.Count > limit Then rows = rows.GetRange(0, limit)
        Return HistoryRowsAsText(rows)
    End Function

    ''' <summary>Read the alarm rows in the window/group for the analytics summary through the
    ''' history reader, at most cap rows, optionally filtered to one alarm id.</summary>
    Private Function ReadAnalyticsSampleThroughHistoryReader(fromTime As Date, toTime As Date, group As String,
                                                             cap As Integer, ByRef capped As Boolean,
                                                             Optional alarmId As String = Nothing) As List(Of Dictionary(Of String, Object))

        ' With an alarm id, the reader is left uncapped because the id filter runs afterwards in
        ' memory; a cap applied first could cut away matching rows.
        Dim rows As List(Of Dictionary(Of String, Object)) = ReadAlarmRecordsThroughHistoryReader(fromTime, toTime,
                                                                                                 group, Nothing, Nothing,
                                                                                                 If(String.IsNullOrEmpty(alarmId), cap, Integer.MaxValue))
        If Not String.IsNullOrEmpty(alarmId) Then
            ' Only a String Id can match. Any other Id is treated as "" and never equals the
            ' non-empty alarmId.
            rows = rows.Where(Function(r) CStr(If(TryCast(r("Id"), String), "")) = alarmId).ToList()
        End If
        ' capped is set as soon as the count reaches cap, so exactly cap rows (for example 200000
        ' of 200000) still reports True.
        capped = (rows.Count >= cap)
        If rows.Count > cap Then rows = rows.GetRange(0, cap)
        Return rows

    End Function

    ''' <summary>The configured DB port of the providers that have a dedicated port field; 0 for the others.</summary>
    Private Function ResolveDBPort() As Integer
        Select Case m_DBProvider
            Case DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE : Return m_SQLServerPort
            Case DBProviderTypes.Oracle : Return m_OraclePort
            Case DBProviderTypes.mySQL : Return m_mySQLPort
            Case DBProviderTypes.MariaDB : Return m_MariaDBPort
            Case DBProviderTypes.PostgreSQL : Return m_PostgreSQLPort
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>Does the configured table hold every core alarm logging column.</summary>
    Friend Function VerifyTable() As Object

        Try
            ' The guards run before any database contact and return at the first failure: logging
            ' disabled, tag-driven names, unsupported provider, then empty table name.
            If Not m_LogToDB Then
                Return New With {.status = "inactive", .message = "Log to Database is not enabled for this alarm logging group."}
            End If
            ' When several names are tag-driven, the message names the first in the order table,
            ' database, server.
            If m_UseTagValueForTableName OrElse m_UseTagValueForDatabaseName OrElse m_UseTagValueForDBServerName Then
                Return New With {.status = "unsupported", .message = "This group’s " & If(m_UseTagValueForTableName, "table name", If(m_UseTagValueForDatabaseName, "database name", "database server name")) & " comes from a tag at runtime, so the target can’t be verified from the saved configuration. Use Test Connection to confirm reachability."}
            End If
            Select Case m_DBProvider
                ' The listed providers have no statements, so they fall through to the schema
                ' read; any other provider returns "unsupported".
                Case DBProviderTypes.SQLServer, DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.Oracle,
                     DBProviderTypes.PostgreSQL, DBProviderTypes.MariaDB, DBProviderTypes.mySQL, DBProviderTypes.SQLite
                Case Else
                    Return New With {.status = "unsupported", .message = "Table verification isn't available for " & m_DBProvider.ToString() & " — it has no fixed table schema."}
            End Select
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No table name is set for this alarm logging group."}
            Dim cols As List(Of String)
            Try
                ' A failure to read the schema becomes an "error" status carrying the exception
                ' message; the outer Try covers everything else.
                cols = DBConnectionTester.ReadTableColumns(m_DBProvider, m_DBServerName, m_DatabaseName, ResolveDBPort(), m_DBUserName,
                                                           m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate,
                                                           m_ConnectTimeout, m_TableName)
            Catch ex As Exception
                Return New With {.status = "error", .message = "Couldn't read the table schema: " & ex.Message}
            End Try
            ' An empty column list is taken to mean the table wasn't found, so every core column
            ' is reported missing.
            If cols.Count = 0 Then Return New With {.status = "warning", .tableExists = False, .missing = AlarmCoreColumns, .message = "Table """ & m_TableName & """ was not found in the database. OAS creates and verifies the alarm table automatically, so it will re-add this on the next alarm write — but if the table was changed by hand, put it back to the OAS format."}
            ' Column names are compared ignoring case, so a column stored as "ID" satisfies a core
            ' name "Id".
            Dim colSet As New HashSet(Of String)(cols, StringComparer.OrdinalIgnoreCase)
            Dim missing As New List(Of String)()
            For Each n As String In AlarmCoreColumns
                If Not colSet.Contains(n) Then missing.Add(n)
            Next
            If missing.Count = 0 Then Return New With {.status = "ok", .tableExists = True, .message = "Table """ & m_TableName & """ exists and all " & AlarmCoreColumns.Length.ToString() & " core alarm column(s) are present."}
            Return New With {.status = "warning", .tableExists = True, .missing = missing.ToArray(), .message = missing.Count.ToString() & " core alarm column(s) missing from """ & m_TableName & """: " & String.Join(", ", missing) & ". OAS creates and verifies the alarm table automatically, so it will re-add this on the next alarm write — but if the table was changed by hand, put it back to the OAS format."}
        Catch ex As Exception
            Return New With {.status = "error", .message = "Error verifying the table: " & ex.Message}
        End Try

    End Function

    ''' <summary>The most recent alarm rows of the configured table.</summary>
    Friend Function RecentRows(limit As Integer) As Object
        Try
            ' Every return, including the failures, carries a rows list, empty unless the status
            ' is "ok".
            If Not m_LogToDB Then Return New With {.status = "inactive", .message = "Log to Database is not enabled for this alarm logging group.", .rows = New List(Of Dictionary(Of String, Object))()}
            ' Unlike VerifyTable, a tag-driven server name doesn't block this read.
            If m_UseTagValueForTableName OrElse m_UseTagValueForDatabaseName Then Return New With {.status = "unsupported", .message = "This group’s table/database name comes from a tag at runtime, so its rows can’t be read from the saved configuration.", .rows = New List(Of Dictionary(Of String, Object))()}
            If Not HasAlarmAnalyticsReads() Then Return New With {.status = "unsupported", .message = "Recent rows aren't available for " & m_DBProvider.ToString() & ".", .rows = New List(Of Dictionary(Of String, Object))()}
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No table name is set for this alarm logging group.", .rows = New List(Of Dictionary(Of String, Object))()}
            ' The two paths clamp limit differently. The history reader path turns zero, negative
            ' or values above 500 into 25. The direct path only replaces zero or negative with 25,
            ' so 1000 passes through there.
            If ReadsThroughHistoryReader() Then Return New With {.status = "ok", .rows = ReadRecentRowsThroughHistoryReader(If(limit <= 0 OrElse limit > 500, 25, limit))}
            Dim rows As List(Of Dictionary(Of String, Object)) = DBConnectionTester.ReadRecentRows(m_DBProvider, m_DBServerName, m_DatabaseName, ResolveDBPort(), m_DBUserName, m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout, m_TableName, "AlarmDateTime", If(limit <= 0, 25, limit))
            Return New With {.status = "ok", .rows = rows}
        Catch ex As Exception
            Return New With {.status = "error", .message = ex.Message, .rows = New List(Of Dictionary(Of String, Object))()}
        End Try
    End Function

    ''' <summary>The storage settings whose value comes from a tag at runtime, as { label, tag name } pairs.</summary>
    Friend Function GetActiveTagReferences() As List(Of String())
        ' Each enabled tag-driven setting adds a { label, tag name } pair, with a missing tag name
        ' shown as "". The empty Catch returns whatever pairs were gathered before a failure.
        Dim refs As New List(Of String())()
        Try
            If m_UseTagValueToChangePathForCSVFileName Then refs.Add({"CSV file path tag", If(m_TagForPathForCSVFileName, "")})
            If m_UseTagValueToChangeCSVFileName Then refs.Add({"CSV file name tag", If(m_TagForCSVFileName, "")})
            If m_UseTagValueForDBServerName Then refs.Add({"database server-name tag", If(m_TagForDBServerName, "")})
            If m_UseTagValueForDatabaseName Then refs.Add({"database-name tag", If(m_TagForDatabaseName, "")})
            If m_UseTagValueForTableName Then refs.Add({"table-name tag", If(m_TagForTableName, "")})
        Catch
        End Try
        Return refs
    End Function

    ''' <summary>The configured DB server; empty when logging to a database isn't enabled.</summary>
    Friend ReadOnly Property CfgDBServerName As String
        Get
            ' Returns "" rather than Nothing, both when logging is off and when no server is set.
            If Not m_LogToDB Then Return ""
            Return If(m_DBServerName, "")
        End Get
    End Property

    ''' <summary>The configured database; empty when logging to a database isn't enabled.</summary>
    Friend ReadOnly Property CfgDatabaseName As String
        Get
            If Not m_LogToDB Then Return ""
            Return If(m_DatabaseName, "")
        End Get
    End Property

    ''' <summary>Read historical alarm rows from the configured table over [fromTime, toTime], optionally
    ''' filtered to one alarm logging group and/or to priorities between minPriority and maxPriority,
    ''' capped at limit.</summary>
    Friend Function HistoryRows(fromTime As Date, toTime As Date, group As String,
                                minPriority As Integer?, maxPriority As Integer?, limit As Integer) As Object
        Try
            ' Same guard order and rows-list shape as RecentRows.
            If Not m_LogToDB Then Return New With {.status = "inactive", .message = "Log to Database is not enabled for this alarm logging group.", .rows = New List(Of Dictionary(Of String, Object))()}
            If m_UseTagValueForTableName OrElse m_UseTagValueForDatabaseName Then Return New With {.status = "unsupported", .message = "This group’s table/database name comes from a tag at runtime, so its rows can’t be read from the saved configuration.", .rows = New List(Of Dictionary(Of String, Object))()}
            If Not HasAlarmAnalyticsReads() Then Return New With {.status = "unsupported", .message = "Alarm history isn't available for " & m_DBProvider.ToString() & ".", .rows = New List(Of Dictionary(Of String, Object))()}
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No table name is set for this alarm logging group.", .rows = New List(Of Dictionary(Of String, Object))()}
            ' Here limit goes to the history reader helper as received, without the clamp
            ' RecentRows applies.
            If ReadsThroughHistoryReader() Then Return New With {.status = "ok", .rows = ReadHistoryRowsThroughHistoryReader(fromTime, toTime, group, minPriority, maxPriority, limit)}
            Dim rows As List(Of Dictionary(Of String, Object)) = DBConnectionTester.ReadHistoryRows(m_DBProvider, m_DBServerName, m_DatabaseName, ResolveDBPort(), m_DBUserName, m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout, m_TableName, fromTime, toTime, minPriority, maxPriority, group, limit)
            Return New With {.status = "ok", .rows = rows}
        Catch ex As Exception
            Return New With {.status = "error", .message = ex.Message, .rows = New List(Of Dictionary(Of String, Object))()}
        End Try
    End Function

    ''' <summary>Alarm-analytics summary over [fromTime, toTime] (optionally one logging group),
    ''' computed by AlarmAnalyticsSummary.Compute from a sample of at most cap rows.</summary>
    Friend Function AlarmSummary(fromTime As Date, toTime As Date, group As String, cap As Integer, topGroups As Integer) As Object
        Try
            If Not m_LogToDB Then Return New With {.status = "inactive", .message = "Log to Database is not enabled for this alarm logging group."}
            If m_UseTagValueForTableName OrElse m_UseTagValueForDatabaseName Then Return New With {.status = "unsupported", .message = "This group’s table/database name comes from a tag at runtime, so its rows can’t be read from the saved configuration."}
            If Not HasAlarmAnalyticsReads() Then Return New With {.status = "unsupported", .message = "Alarm analytics isn't available for " & m_DBProvider.ToString() & "."}
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No table name is set for this alarm logging group."}
            ' Out-of-range caps (zero, negative or above 500000) fall back to 200000.
            If cap <= 0 OrElse cap > 500000 Then cap = 200000
            Dim sample As List(Of Dictionary(Of String, Object))
            Dim capped As Boolean
            ' The history reader helper sets capped itself through its ByRef argument. The direct
            ' path sets it here with the same rule: the count reached cap.
            If ReadsThroughHistoryReader() Then
                sample = ReadAnalyticsSampleThroughHistoryReader(fromTime, toTime, group, cap, capped, Nothing)
            Else
                sample = DBConnectionTester.ReadAnnunciationSample(m_DBProvider, m_DBServerName, m_DatabaseName, ResolveDBPort(), m_DBUserName, m_DBPassword, m_UseWinNTAuthentication, m_TrustServerCertificate, m_ConnectTimeout, m_TableName, fromTime, toTime, group, cap)
                capped = sample.Count >= cap
            End If
            ' Compute receives the capped flag and the stored analytics configuration along with
            ' the sample, so the summary can show that it came from a truncated sample.
            Dim s As Object = AlarmAnalyticsSummary.Compute(sample, fromTime, toTime, topGroups, capped, OASAlarmAnalyticsConfigStore.GetConfig())
            Return New With {.status = "ok", .capped = capped, .summary = s}
        Catch ex As Exception
            Return New With {.status = "error", .message = ex.Message}
        End Try
    End Function

End Class
