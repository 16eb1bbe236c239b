' Opens short-lived ADO.NET connections to several database providers through one private factory,
' OpenConn, which builds a provider-specific connection string and opens it. The connections serve
' connection tests, schema reads (table columns, procedure existence, procedure parameters),
' time-windowed reads of an alarm table, and a small write path (create table, upsert,
' insert-missing, filtered query). Each function that talks to a database opens and disposes its
' own connection, and the only module state is two read-only column-name sets. SQL text is
' assembled per dialect: identifiers go through QuoteId and QuoteTable, row caps become TOP,
' ROWNUM or LIMIT, and values are bound as parameters marked ":" for Oracle and "@" otherwise.
' Failures surface differently: TestConnection and the write functions return messages,
' ProcedureExists can return Nothing, and the row readers let exceptions propagate.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports Npgsql
Imports MySql.Data.MySqlClient
Imports Oracle.ManagedDataAccess.Client
Imports System.Data.SQLite

Friend Module DBConnectionTester

    ''' <summary>
    ''' Names that ReadColumns keeps as real Date values, so a non-Date value in one of them becomes
    ''' Nothing. The set is case-insensitive, so a requested "alarmdatetime" also matches.
    ''' </summary>
    Private ReadOnly s_AlarmDateColumns As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"AlarmDateTime", "ClearedDateTime", "AckedDateTime"}
    ''' <summary>
    ''' Names that ReadColumns passes through ToBool. A NULL or unparseable value in one of these
    ''' columns becomes False rather than Nothing.
    ''' </summary>
    Private ReadOnly s_AlarmBoolColumns As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {"Active", "Acked"}

    ' Returns (status, message) where status is "ok", "error", or "unsupported".
    Friend Function TestConnection(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer) As String()
        ' Any exception from OpenConn is caught, including a driver error when Open fails within
        ' the connect timeout, and its message becomes the "error" element. OpenConn has already
        ' disposed the connection in that case.
        Try
            Dim conn = OpenConn(provider, server, database, port, user, pwd, useWinAuth, trustCert, timeoutSec)
            ' OpenConn returns Nothing only from its Case Else branch, for a provider it has no
            ' connection code for. That maps to "unsupported" rather than "error".
            If conn Is Nothing Then
                Return New String() {"unsupported", "Connection test isn't available for " & provider.ToString() & " yet. Supported: SQL Server, PostgreSQL, MySQL, MariaDB, Oracle, SQLite, Redshift."}
            End If
            ' The empty Using block only disposes the connection. Reaching it means Open
            ' succeeded, and that success is the whole test.
            Using conn
            End Using
            ' Blank parts are left out. For example, provider SQLServer, server "db1" and database
            ' "" give "Connected successfully to SQLServer at db1.".
            Return New String() {"ok", "Connected successfully to " & provider.ToString() & If(String.IsNullOrEmpty(server), "", " at " & server) & If(String.IsNullOrEmpty(database), "", " / " & database) & "."}
        Catch ex As System.Exception
            Return New String() {"error", ex.Message}
        End Try
    End Function

    ' Column names of a table (schema metadata — never reads row data).
    Friend Function ReadTableColumns(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer, ByVal tableName As String) As System.Collections.Generic.List(Of String)
        ' Stays empty for an unsupported provider. Connect and schema errors are not caught here
        ' and reach the caller.
        Dim cols As New System.Collections.Generic.List(Of String)
        ' Reduce to the bare (unquoted) table name for the schema filter.
        Dim bare As String = If(tableName, "").Trim()
        ' Example: "dbo.[Alarms]" becomes "[Alarms]" after the last dot and then "Alarms" after
        ' the trim. Only the table name is compared, so same-named tables in different schemas all
        ' contribute their columns.
        Dim dotPos As Integer = bare.LastIndexOf("."c)
        If dotPos >= 0 Then bare = bare.Substring(dotPos + 1)
        bare = bare.Trim("["c, "]"c, """"c, "`"c, " "c)
        Using conn = OpenConn(provider, server, database, port, user, pwd, useWinAuth, trustCert, timeoutSec)
            If conn Is Nothing Then Return cols
            ' No restriction values are passed to GetSchema, so all column metadata the provider
            ' returns is read and then filtered in the loop below.
            Dim t As System.Data.DataTable = conn.GetSchema("Columns")
            ' GetSchema collections aren't uniform across providers; pick by name but tolerate
            ' case and availability so the filter never hides a real table's columns.
            Dim hasTableCol As Boolean = t.Columns.Contains("TABLE_NAME")
            ' Falls back to "COLUMN_NAME" when neither spelling is present.
            Dim colNameCol As String = If(t.Columns.Contains("COLUMN_NAME"), "COLUMN_NAME", If(t.Columns.Contains("column_name"), "column_name", "COLUMN_NAME"))
            For Each r As System.Data.DataRow In t.Rows
                ' When the collection has no TABLE_NAME column, nothing is filtered and every
                ' column row is added.
                If hasTableCol Then
                    If Not String.Equals(CStr(r("TABLE_NAME")), bare, System.StringComparison.OrdinalIgnoreCase) Then Continue For
                End If
                ' Columns are added in the order the provider lists them, and duplicates are not
                ' removed.
                cols.Add(CStr(r(colNameCol)))
            Next
        End Using
        Return cols
    End Function

    ' Most recent n rows of a table, newest first.
    ' orderColumn may be blank or wrong-case — if the order column errors we retry unordered.
    Friend Function ReadRecentRows(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer, ByVal tableName As String, ByVal orderColumn As String, ByVal limit As Integer) As System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        Dim rows As New System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        ' Example: a limit of 0 or 1000 becomes 25, while 500 is kept as it is.
        If limit <= 0 OrElse limit > 500 Then limit = 25
        Using conn = OpenConn(provider, server, database, port, user, pwd, useWinAuth, trustCert, timeoutSec)
            If conn Is Nothing Then Return rows
            Dim cmd As DbCommand = conn.CreateCommand
            ' BuildTopNSelect quotes the order column with the provider's identifier quoting, so
            ' the name must match as the dialect compares quoted names.
            cmd.CommandText = BuildTopNSelect(provider, tableName, orderColumn, limit)
            ' A provider that rejects the CommandTimeout assignment doesn't abort the read,
            ' because the empty Catch ignores it. Values outside 1..30 seconds become 10.
            Try : cmd.CommandTimeout = If(timeoutSec > 0 AndAlso timeoutSec <= 30, timeoutSec, 10) : Catch : End Try
            Dim rdr As DbDataReader = Nothing
            Try
                ' The retry runs after any exception from the first execution, not only a bad
                ' order column. A failure of the unordered retry propagates to the caller.
                rdr = cmd.ExecuteReader()
            Catch
                ' ORDER BY may reference a column that isn't there (wrong-case target column);
                ' fall back to an unordered TOP n rather than showing nothing.
                cmd.CommandText = BuildTopNSelect(provider, tableName, "", limit)
                rdr = cmd.ExecuteReader()
            End Try
            ' Each value is normalised the same way as in ReadHistoryRows and QueryRows. DBNull
            ' becomes Nothing, and a Date becomes text in the "yyyy-MM-dd HH:mm:ss" pattern, on a
            ' 24-hour clock with no fractional seconds.
            Using rdr
                While rdr.Read()
                    Dim r As New System.Collections.Generic.Dictionary(Of String, Object)
                    For i As Integer = 0 To rdr.FieldCount - 1
                        Dim v As Object = rdr.GetValue(i)
                        If v Is DBNull.Value Then
                            v = Nothing
                        ElseIf TypeOf v Is Date Then
                            v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
                        End If
                        ' Keys are the reader's column names. If a result has two columns with the
                        ' same name, the later value overwrites the earlier one in the dictionary.
                        r(rdr.GetName(i)) = v
                    Next
                    rows.Add(r)
                End While
            End Using
        End Using
        Return rows
    End Function

    ' Procedure-existence check.
    ' Existence-only by design — never reads parameter metadata (which is brittle across
    ' providers). Compares BARE names, case-insensitively. Returns Nothing when it can't
    ' be determined.
    Friend Function ProcedureExists(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer, ByVal procName As String) As Object
        ' SQLite has no stored procedures, so the answer is "unknown" and no connection is opened.
        If provider = DBProviderTypes.SQLite Then Return Nothing
        Dim bare As String = BareName(procName)
        ' OpenConn is outside the Try, so a connection failure throws to the caller instead of
        ' returning Nothing.
        Using conn = OpenConn(provider, server, database, port, user, pwd, useWinAuth, trustCert, timeoutSec)
            If conn Is Nothing Then Return Nothing
            Try
                Dim t As System.Data.DataTable = conn.GetSchema("Procedures")
                ' FindCol tries these names in order. If the collection has none of them,
                ' existence can't be judged and Nothing is returned.
                Dim nc As String = FindCol(t, "SPECIFIC_NAME", "ROUTINE_NAME", "PROCEDURE_NAME", "NAME", "specific_name", "routine_name")
                If nc = "" Then Return Nothing
                For Each r As System.Data.DataRow In t.Rows
                    ' Both sides are reduced by BareName, so "dbo.GetAlarms" and "[GetAlarms]"
                    ' compare equal. A NULL name cell makes CStr throw, and the Catch then turns
                    ' that into Nothing.
                    If String.Equals(BareName(CStr(r(nc))), bare, System.StringComparison.OrdinalIgnoreCase) Then Return True
                Next
                Return False
            Catch
                Return Nothing ' unknown
            End Try
        End Using
    End Function

    ' Best-effort declared parameter list of a stored procedure. Returns Name/Type/Direction
    ' triples; an empty list means "couldn't determine from metadata".
    Friend Function ReadProcedureParameters(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer, ByVal procName As String) As System.Collections.Generic.List(Of String())
        Dim params As New System.Collections.Generic.List(Of String())
        ' SQLite yields an empty list without connecting, which callers read as "couldn't
        ' determine".
        If provider = DBProviderTypes.SQLite Then Return params
        Dim bare As String = BareName(procName)
        Using conn = OpenConn(provider, server, database, port, user, pwd, useWinAuth, trustCert, timeoutSec)
            If conn Is Nothing Then Return params
            ' Two spellings of the collection name are tried in turn. A GetSchema call that throws
            ' for an unknown collection is swallowed by the Catch below, and the next spelling is
            ' tried.
            Dim collections = New String() {"ProcedureParameters", "Procedure Parameters"}
            For Each coll In collections
                Try
                    Dim pt As System.Data.DataTable = conn.GetSchema(coll)
                    Dim pn As String = FindCol(pt, "SPECIFIC_NAME", "ROUTINE_NAME", "PROCEDURE_NAME", "specific_name", "routine_name")
                    Dim argNc As String = FindCol(pt, "PARAMETER_NAME", "parameter_name", "COLUMN_NAME", "ARGUMENT_NAME", "NAME")
                    Dim tyC As String = FindCol(pt, "DATA_TYPE", "data_type", "PARAMETER_DATA_TYPE", "TYPE_NAME")
                    Dim dirC As String = FindCol(pt, "PARAMETER_MODE", "parameter_mode", "DIRECTION", "IN_OUT")
                    ' Without a parameter-name column the collection gives nothing usable, so the
                    ' next spelling is tried.
                    If argNc = "" Then Continue For
                    For Each pr As System.Data.DataRow In pt.Rows
                        ' When no procedure-name column was found, pn is "" and every row with a
                        ' parameter name is taken. The result can then include parameters of other
                        ' procedures.
                        If pn = "" OrElse String.Equals(BareName(CStr(pr(pn))), bare, System.StringComparison.OrdinalIgnoreCase) Then
                            ' Rows whose parameter name is NULL or blank are skipped.
                            Dim nm As String = If(IsDBNull(pr(argNc)), "", CStr(pr(argNc)))
                            If Not String.IsNullOrWhiteSpace(nm) Then
                                ' Each entry is {Name, Type, Direction}. Type and Direction are ""
                                ' when their column is missing or the cell is NULL.
                                params.Add(New String() {StripParamMarker(nm), If(tyC = "" OrElse IsDBNull(pr(tyC)), "", CStr(pr(tyC))), If(dirC = "" OrElse IsDBNull(pr(dirC)), "", CStr(pr(dirC)))})
                            End If
                        End If
                    Next
                    ' The first collection that produces at least one parameter wins. An empty
                    ' result falls through to the next spelling.
                    If params.Count > 0 Then Return params
                Catch
                End Try
            Next
            ' Reached only with an empty list, because any non-empty result has already been
            ' returned.
            If provider = DBProviderTypes.Oracle Then
                Try
                    Dim cmd As DbCommand = conn.CreateCommand
                    ' Arguments come back in declared order by POSITION. Rows without an
                    ' ARGUMENT_NAME are excluded in SQL. Matching is on OBJECT_NAME alone, so
                    ' every object with that name contributes rows.
                    cmd.CommandText = "SELECT ARGUMENT_NAME, DATA_TYPE, IN_OUT FROM ALL_ARGUMENTS WHERE OBJECT_NAME = :pn AND ARGUMENT_NAME IS NOT NULL ORDER BY POSITION"
                    Dim p As DbParameter = cmd.CreateParameter()
                    ' The name is upper-cased because Oracle's data dictionary stores unquoted
                    ' identifiers in upper case. The parameter name is given without the ":" that
                    ' appears in the SQL text.
                    p.ParameterName = "pn" : p.Value = bare.ToUpperInvariant()
                    cmd.Parameters.Add(p)
                    Using rdr As DbDataReader = cmd.ExecuteReader()
                        While rdr.Read()
                            ' Entries use the same {Name, Type, Direction} layout as the GetSchema
                            ' path, with NULL type or direction becoming "".
                            params.Add(New String() {StripParamMarker(CStr(rdr.GetValue(0))), If(rdr.IsDBNull(1), "", CStr(rdr.GetValue(1))), If(rdr.IsDBNull(2), "", CStr(rdr.GetValue(2)))})
                        End While
                    End Using
                Catch
                End Try
            End If
        End Using
        Return params
    End Function

    ' Last dotted segment, unquoted — a procedure has to match exactly on this, regardless of
    ' any schema these providers put in front.
    Private Function BareName(ByVal s As String) As String
        ' Example: ' sch."Proc" ' becomes 'sch."Proc"', then '"Proc"' after the last dot, and
        ' 'Proc' after the trim. Nothing passed in becomes "".
        Dim b As String = If(s, "").Trim()
        Dim dp As Integer = b.LastIndexOf("."c)
        If dp >= 0 Then b = b.Substring(dp + 1)
        Return b.Trim("["c, "]"c, """"c, "`"c, " "c)
    End Function

    ' The parameter-name column includes the declaration markers clients put on SQL/TSQL
    ' parameters (@) or Oracle binds (:) — those markers come off.
    Private Function StripParamMarker(ByVal s As String) As String
        ' Every leading marker is removed, so "@AlarmId" becomes "AlarmId", ":p1" becomes "p1" and
        ' "@@x" becomes "x".
        Return If(s, "").TrimStart("@"c, ":"c, "?"c, " "c).Trim()
    End Function

    ' First of the candidate column names that actually exists on the schema table (exact,
    ' case-sensitive first, then a case-insensitive pass), or "" if none. GetSchema collections
    ' aren't uniform across providers or drivers, so every read goes through this rather than
    ' assuming a fixed column.
    Private Function FindCol(ByVal dt As System.Data.DataTable, ByVal ParamArray candidates As String()) As String
        ' Candidates are tried in the caller's order, so when a table has several of them the
        ' earlier name wins.
        For Each c In candidates
            If dt.Columns.Contains(c) Then Return c
        Next
        ' The second pass returns the table's own spelling of the column, so the later row lookup
        ' uses the name exactly as the table stores it.
        For Each c In candidates
            For Each col As System.Data.DataColumn In dt.Columns
                If String.Equals(col.ColumnName, c, System.StringComparison.OrdinalIgnoreCase) Then Return col.ColumnName
            Next
        Next
        ' Callers treat "" as "not available". ProcedureExists then returns Nothing, and
        ' ReadProcedureParameters skips the collection or leaves that field blank.
        Return ""
    End Function

    ' Quote an identifier for the target provider.
    Private Function QuoteId(ByVal provider As DBProviderTypes, ByVal id As String) As String
        ' Outer brackets, quotes and backticks are stripped first, so an already quoted input
        ' isn't quoted twice. Example: "[Priority]" becomes "Priority" and then "[Priority]" for
        ' SQL Server.
        Dim u As String = If(id, "").Trim("["c, "]"c, """"c, "`"c, " "c)
        Select Case provider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                ' Example: "a]b" becomes "[a]]b]", because a closing bracket inside the name is
                ' doubled.
                Return "[" & u.Replace("]", "]]") & "]"
            Case DBProviderTypes.mySQL, DBProviderTypes.MariaDB
                Return "`" & u.Replace("`", "``") & "`"
            Case DBProviderTypes.Oracle
                ' Upper-casing matches how Oracle stores unquoted identifiers, so "AlarmDateTime"
                ' becomes "ALARMDATETIME" in quotes.
                Return """" & u.ToUpperInvariant.Replace("""", """""") & """"
            Case Else
                ' PostgreSQL, Redshift, SQLite and other providers get standard double quotes with
                ' case kept. Quoted names on PostgreSQL must therefore match the stored case
                ' exactly.
                Return """" & u.Replace("""", """""") & """"
        End Select
    End Function

    Private Function QuoteTable(ByVal provider As DBProviderTypes, ByVal tableName As String) As String
        ' Every dot splits the name and each part is quoted on its own. Example: "dbo.Alarms"
        ' becomes "[dbo].[Alarms]" on SQL Server and `dbo`.`Alarms` on MySQL.
        Dim parts() As String = If(tableName, "").Split("."c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = QuoteId(provider, parts(i))
        Next
        Return String.Join(".", parts)
    End Function

    ' Alarm history window — AlarmDateTime bounded, optional priority band and
    ' System/Group name. Parameterized (dialect-matched markers off AlarmDateTime, which is
    ' always a real DateTime; priority/group are cast to Integer/String so values are safe).
    Friend Function ReadHistoryRows(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer, ByVal tableName As String, ByVal fromTime As Date, ByVal toTime As Date, ByVal minPriority As Integer?, ByVal maxPriority As Integer?, ByVal group As String, ByVal limit As Integer) As System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        Dim rows As New System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        ' Example: a limit of 0 or 9000 becomes 500, while 5000 is kept.
        If limit <= 0 OrElse limit > 5000 Then limit = 500
        ' The marker appears only in the SQL text. The bound parameters below are named without
        ' it.
        Dim marker As String = If(provider = DBProviderTypes.Oracle, ":", "@")
        ' The column is quoted once here and reused in both time bounds.
        Dim dtCol As String = QuoteId(provider, "AlarmDateTime")
        Dim where As New System.Collections.Generic.List(Of String)
        Dim pairs As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))
        ' Both time bounds are inclusive, so a row exactly at fromTime or toTime is returned.
        where.Add(dtCol & " >= " & marker & "pFrom") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pFrom", fromTime))
        where.Add(dtCol & " <= " & marker & "pTo") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pTo", toTime))
        ' The priority bounds are independent. A minimum of 2 alone gives Priority >= 2. When
        ' either bound is set, rows with NULL Priority drop out, because comparisons with NULL are
        ' not true in SQL.
        If minPriority.HasValue Then where.Add(QuoteId(provider, "Priority") & " >= " & marker & "pMinPri") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pMinPri", minPriority.Value))
        If maxPriority.HasValue Then where.Add(QuoteId(provider, "Priority") & " <= " & marker & "pMaxPri") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pMaxPri", maxPriority.Value))
        ' The group is trimmed and compared for exact equality, with no wildcard matching.
        If Not String.IsNullOrWhiteSpace(group) Then where.Add(QuoteId(provider, "AlarmGroup") & " = " & marker & "pGroup") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pGroup", group.Trim()))
        ' The two time bounds are always present, so the clause always starts with a real
        ' condition.
        Dim whereSql As String = " WHERE " & String.Join(" AND ", where)
        Using conn = OpenConn(provider, server, database, port, user, pwd, useWinAuth, trustCert, timeoutSec)
            If conn Is Nothing Then Return rows
            Dim cmd As DbCommand = conn.CreateCommand
            cmd.CommandText = BuildHistorySelect(provider, tableName, whereSql, limit)
            For Each kv In pairs
                Dim p As DbParameter = cmd.CreateParameter()
                ' Every value here is a Date, an Integer or a trimmed string, and only a Nothing
                ' would become DBNull.
                p.ParameterName = kv.Key : p.Value = If(kv.Value, DBNull.Value)
                cmd.Parameters.Add(p)
            Next
            ' Same timeout rule as ReadRecentRows: 1..30 seconds is kept and anything else becomes
            ' 10.
            Try : cmd.CommandTimeout = If(timeoutSec > 0 AndAlso timeoutSec <= 30, timeoutSec, 10) : Catch : End Try
            ' There is no fallback query here. A table lacking AlarmDateTime, Priority or
            ' AlarmGroup makes this call throw to the caller.
            Using rdr As DbDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    Dim r As New System.Collections.Generic.Dictionary(Of String, Object)
                    For i As Integer = 0 To rdr.FieldCount - 1
                        Dim v As Object = rdr.GetValue(i)
                        If v Is DBNull.Value Then
                            v = Nothing
                        ElseIf TypeOf v Is Date Then
                            v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
                        End If
                        r(rdr.GetName(i)) = v
                    Next
                    rows.Add(r)
                End While
            End Using
        End Using
        Return rows
    End Function

    Private Function BuildHistorySelect(ByVal provider As DBProviderTypes, ByVal tableName As String, ByVal whereSql As String, ByVal limit As Integer) As String
        Dim tbl As String = QuoteTable(provider, tableName)
        ' Newest rows come first, so the cap keeps the most recent alarms in the window.
        Dim ob As String = " ORDER BY " & QuoteId(provider, "AlarmDateTime") & " DESC"
        Select Case provider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                Return "SELECT TOP " & limit.ToString() & " * FROM " & tbl & whereSql & ob
            Case DBProviderTypes.Oracle
                ' The sort sits in the inner query because ROWNUM is assigned before ORDER BY in
                ' the same query. Filtering it in the outer query keeps the newest rows rather
                ' than an arbitrary set. Example: limit 500 gives "... WHERE ROWNUM <= 500" around
                ' the sorted inner select.
                Return "SELECT * FROM (SELECT * FROM " & tbl & whereSql & ob & ") WHERE ROWNUM <= " & limit.ToString()
            Case Else
                ' LIMIT covers PostgreSQL, Redshift, MySQL, MariaDB and SQLite.
                Return "SELECT * FROM " & tbl & whereSql & ob & " LIMIT " & limit.ToString()
        End Select
    End Function

    ' Rate-of-alarms sampling read: narrow columns (the smallest set the chart needs,
    ' nothing else), ascending time, time-bounded, optional System/Group name —
    ' parameterized so any source date type converts correctly. AlarmDateTime comes back
    ' as a true DateTime, Priority/AlarmGroup raw, Active/Acked normalized to Boolean.
    ' Capped at a sane row count so a huge window can't run away.
    Friend Function ReadAnnunciationSample(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer, ByVal tableName As String, ByVal fromTime As Date, ByVal toTime As Date, ByVal group As String, ByVal cap As Integer) As System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        Dim sample As New System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        ' Example: a cap of 0 or 600000 becomes 200000, while 500000 is kept.
        If cap <= 0 OrElse cap > 500000 Then cap = 200000
        Dim marker As String = If(provider = DBProviderTypes.Oracle, ":", "@")
        Dim dtCol As String = QuoteId(provider, "AlarmDateTime")
        Dim where As New System.Collections.Generic.List(Of String)
        Dim pairs As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))
        where.Add(dtCol & " >= " & marker & "pFrom") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pFrom", fromTime))
        where.Add(dtCol & " <= " & marker & "pTo") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pTo", toTime))
        If Not String.IsNullOrWhiteSpace(group) Then where.Add(QuoteId(provider, "AlarmGroup") & " = " & marker & "pGroup") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pGroup", group.Trim()))
        Dim whereSql As String = " WHERE " & String.Join(" AND ", where)
        ' The reader below reads these five columns by ordinal 0 to 4, so their order here must
        ' stay the same.
        Dim cols As String = String.Join(", ", {QuoteId(provider, "AlarmDateTime"), QuoteId(provider, "Priority"), QuoteId(provider, "AlarmGroup"), QuoteId(provider, "Active"), QuoteId(provider, "Acked")})
        Using conn = OpenConn(provider, server, database, port, user, pwd, useWinAuth, trustCert, timeoutSec)
            If conn Is Nothing Then Return sample
            Dim cmd As DbCommand = conn.CreateCommand
            cmd.CommandText = BuildSampleSelect(provider, tableName, cols, whereSql, cap)
            For Each kv In pairs
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = kv.Key : p.Value = If(kv.Value, DBNull.Value)
                cmd.Parameters.Add(p)
            Next
            ' Same clamping as the other reads, but with a 15-second default.
            Try : cmd.CommandTimeout = If(timeoutSec > 0 AndAlso timeoutSec <= 30, timeoutSec, 15) : Catch : End Try
            Using rdr As DbDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    Dim r As New System.Collections.Generic.Dictionary(Of String, Object)
                    Dim dtv As Object = rdr.GetValue(0)
                    ' Anything the driver doesn't return as a Date, including NULL, becomes
                    ' Nothing rather than being parsed.
                    r("AlarmDateTime") = If(TypeOf dtv Is Date, CType(dtv, Object), Nothing)
                    Dim prv As Object = rdr.GetValue(1)
                    r("Priority") = If(prv Is DBNull.Value, Nothing, prv)
                    Dim grv As Object = rdr.GetValue(2)
                    r("AlarmGroup") = If(grv Is DBNull.Value, Nothing, grv)
                    ' ToBool makes NULL False, so these keys always hold a Boolean.
                    r("Active") = ToBool(rdr.GetValue(3))
                    r("Acked") = ToBool(rdr.GetValue(4))
                    sample.Add(r)
                End While
            End Using
        End Using
        Return sample
    End Function

    ''' <summary>
    ''' Shared by ReadAnnunciationSample and ReadColumns. Rows are sorted oldest first and the cap
    ''' is applied after sorting, so a capped result keeps the earliest rows of the window.
    ''' </summary>
    Private Function BuildSampleSelect(ByVal provider As DBProviderTypes, ByVal tableName As String, ByVal cols As String, ByVal whereSql As String, ByVal cap As Integer) As String
        Dim tbl As String = QuoteTable(provider, tableName)
        Dim ob As String = " ORDER BY " & QuoteId(provider, "AlarmDateTime") & " ASC"
        Select Case provider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                Return "SELECT TOP " & cap.ToString() & " " & cols & " FROM " & tbl & whereSql & ob
            Case DBProviderTypes.Oracle
                ' The Oracle wrap keeps ROWNUM outside the sorted inner query, as in
                ' BuildHistorySelect.
                Return "SELECT * FROM (SELECT " & cols & " FROM " & tbl & whereSql & ob & ") WHERE ROWNUM <= " & cap.ToString()
            Case Else
                Return "SELECT " & cols & " FROM " & tbl & whereSql & ob & " LIMIT " & cap.ToString()
        End Select
    End Function

    ' Multi-series metric read: just the requested columns, time-bounded, ordered
    ' ascending, optionally scoped to one group and one alarm. Date columns
    ' (AlarmDateTime/ClearedDateTime/AckedDateTime) come back as true Date, Active/Acked
    ' as Boolean, everything else raw. Columns are quoted per provider and values bound
    ' as parameters.
    Friend Function ReadColumns(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer, ByVal tableName As String, ByVal columns As String(), ByVal fromTime As Date, ByVal toTime As Date, ByVal group As String, ByVal cap As Integer, Optional ByVal alarmId As String = "") As System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        Dim rows As New System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        ' Returns an empty list before any connection when no columns are requested.
        If columns Is Nothing OrElse columns.Length = 0 Then Return rows
        ' Same cap rule as ReadAnnunciationSample: values outside 1..500000 become 200000.
        If cap <= 0 OrElse cap > 500000 Then cap = 200000
        Dim marker As String = If(provider = DBProviderTypes.Oracle, ":", "@")
        Dim dtCol As String = QuoteId(provider, "AlarmDateTime")
        Dim where As New System.Collections.Generic.List(Of String)
        Dim pairs As New System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object))
        where.Add(dtCol & " >= " & marker & "pFrom") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pFrom", fromTime))
        where.Add(dtCol & " <= " & marker & "pTo") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pTo", toTime))
        If Not String.IsNullOrWhiteSpace(group) Then where.Add(QuoteId(provider, "AlarmGroup") & " = " & marker & "pGroup") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pGroup", group.Trim()))
        ' An optional exact-match filter on AlarmID. A blank alarmId adds no condition.
        If Not String.IsNullOrWhiteSpace(alarmId) Then where.Add(QuoteId(provider, "AlarmID") & " = " & marker & "pAlarm") : pairs.Add(New System.Collections.Generic.KeyValuePair(Of String, Object)("pAlarm", alarmId.Trim()))
        Dim whereSql As String = " WHERE " & String.Join(" AND ", where)
        ' The quoted names go into the SQL. The dictionary keys below use the caller's original
        ' spelling from columns(i), not the reader's names.
        Dim qcs(columns.Length - 1) As String
        For i As Integer = 0 To columns.Length - 1
            qcs(i) = QuoteId(provider, columns(i))
        Next
        Dim cols As String = String.Join(", ", qcs)
        Using conn = OpenConn(provider, server, database, port, user, pwd, useWinAuth, trustCert, timeoutSec)
            If conn Is Nothing Then Return rows
            Dim cmd As DbCommand = conn.CreateCommand
            cmd.CommandText = BuildSampleSelect(provider, tableName, cols, whereSql, cap)
            For Each kv In pairs
                Dim p As DbParameter = cmd.CreateParameter()
                p.ParameterName = kv.Key : p.Value = If(kv.Value, DBNull.Value)
                cmd.Parameters.Add(p)
            Next
            Try : cmd.CommandTimeout = If(timeoutSec > 0 AndAlso timeoutSec <= 30, timeoutSec, 15) : Catch : End Try
            Using rdr As DbDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    Dim r As New System.Collections.Generic.Dictionary(Of String, Object)
                    ' Values are read by ordinal in the requested order, so the select list and
                    ' this loop must stay aligned.
                    For i As Integer = 0 To columns.Length - 1
                        Dim v As Object = rdr.GetValue(i)
                        ' Membership is case-insensitive, so "alarmdatetime" is also treated as a
                        ' date column.
                        If s_AlarmDateColumns.Contains(columns(i)) Then
                            ' Genuine date column — keep as true Date.
                            r(columns(i)) = If(TypeOf v Is Date, CType(v, Object), Nothing)
                        ElseIf s_AlarmBoolColumns.Contains(columns(i)) Then
                            r(columns(i)) = ToBool(v)
                        Else
                            ' Any other column is passed through raw, with DBNull becoming
                            ' Nothing.
                            r(columns(i)) = If(v Is DBNull.Value, Nothing, v)
                        End If
                    Next
                    rows.Add(r)
                End While
            End Using
        End Using
        Return rows
    End Function

    ' Boolean values may be stored as real booleans, numbers, or 0/1/true/false text.
    Private Function ToBool(ByVal v As Object) As Boolean
        ' Both Nothing and DBNull count as False.
        If v Is Nothing OrElse v Is DBNull.Value Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        Try
            ' Numbers and numeric text convert here. "0" gives False, 7 gives True, and 0.4 rounds
            ' to 0 and gives False. Text such as "true" throws and falls through to the text test
            ' below.
            Return Convert.ToInt64(v) <> 0L
        Catch
        End Try
        Dim s As String = v.ToString().Trim().ToLowerInvariant()
        ' Comparison is trimmed and lower-cased, so " Yes " and "T" count as True. Any other text,
        ' such as "no" or "", gives False.
        Return s = "true" OrElse s = "1" OrElse s = "yes" OrElse s = "t"
    End Function

    Private Function BuildTopNSelect(ByVal provider As DBProviderTypes, ByVal tableName As String, ByVal orderColumn As String, ByVal limit As Integer) As String
        Dim tbl As String = QuoteTable(provider, tableName)
        ' A blank order column adds no ORDER BY. ReadRecentRows uses this for its unordered retry.
        Dim ob As String = If(String.IsNullOrWhiteSpace(orderColumn), "", " ORDER BY " & QuoteId(provider, orderColumn) & " DESC")
        Select Case provider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                Return "SELECT TOP " & limit.ToString() & " * FROM " & tbl & ob
            Case DBProviderTypes.Oracle
                ' With an ORDER BY, the sort is done in a subquery so that ROWNUM caps the already
                ' sorted rows.
                If ob <> "" Then Return "SELECT * FROM (SELECT * FROM " & tbl & ob & ") WHERE ROWNUM <= " & limit.ToString()
                ' Without an order, ROWNUM can filter the table directly.
                Return "SELECT * FROM " & tbl & " WHERE ROWNUM <= " & limit.ToString()
            Case Else
                ' Example: table "Alarms", order "Id", limit 25 on PostgreSQL gives SELECT * FROM
                ' "Alarms" ORDER BY "Id" DESC LIMIT 25.
                Return "SELECT * FROM " & tbl & ob & " LIMIT " & limit.ToString()
        End Select
    End Function

    Private Function OpenConn(ByVal provider As DBProviderTypes, ByVal server As String, ByVal database As String, ByVal port As Integer, ByVal user As String, ByVal pwd As String, ByVal useWinAuth As Boolean, ByVal trustCert As Boolean, ByVal timeoutSec As Integer) As DbConnection
        ' Nothing inputs become "", so the string building and comparisons below never see
        ' Nothing.
        server = If(server, "") : database = If(database, "") : user = If(user, "") : pwd = If(pwd, "")
        ' Example: a timeout of 0 or 45 becomes 10, while 20 stays 20. The same value is used as
        ' each driver's connect timeout.
        If timeoutSec <= 0 OrElse timeoutSec > 30 Then timeoutSec = 10

        Dim conn As DbConnection = Nothing
        Select Case provider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                ' "(local)" is the Windows instance alias for localhost, which "localhost"
                ' covers everywhere; the standard database port isn't appended (driver default).
                If server = "(local)" Then server = "localhost"
                Dim sb As New SqlClient.SqlConnectionStringBuilder
                Select Case port
                    ' Example: server "db1" with port 0 or 1433 gives "db1", while port 1500 gives
                    ' "db1,1500", which is SqlClient's host,port syntax.
                    Case 0, 1433 : sb.DataSource = server
                    Case Else : sb.DataSource = server & "," & port.ToString()
                End Select
                sb.InitialCatalog = database
                If useWinAuth Then
                    ' Integrated security uses the process's Windows identity, so user and
                    ' password are not put into the string.
                    sb.IntegratedSecurity = True
                Else
                    sb.IntegratedSecurity = False : sb.UserID = user : sb.Password = pwd
                End If
                ' TrustServerCertificate is set only when requested. Otherwise the builder's
                ' default stays in place.
                If trustCert Then sb.TrustServerCertificate = True
                sb.ConnectTimeout = timeoutSec
                conn = New SqlConnection(sb.ConnectionString)
            ' PostgreSQL and Redshift share the Npgsql driver. Port 0 leaves Npgsql's default
            ' port.
            Case DBProviderTypes.PostgreSQL, DBProviderTypes.Redshift
                Dim sb As New NpgsqlConnectionStringBuilder
                sb.Host = server
                If port <> 0 Then sb.Port = port
                sb.Database = database : sb.Username = user : sb.Password = pwd
                sb.Timeout = timeoutSec
                conn = New NpgsqlConnection(sb.ConnectionString)
            Case DBProviderTypes.mySQL, DBProviderTypes.MariaDB
                ' "(local)" is resolved as localhost here too.
                If server = "(local)" Then server = "localhost"
                ' This string is built by hand. User and password are wrapped in single quotes
                ' with embedded quotes doubled, so the password o'k is written as 'o''k'. Empty
                ' user or password adds no key.
                Dim s As String = "Server=" & server & ";"
                If port <> 0 Then s &= "Port=" & port.ToString() & ";"
                s &= "Database=" & database & ";"
                If user <> "" Then s &= "Uid='" & user.Replace("'", "''") & "';"
                If pwd <> "" Then s &= "Pwd='" & pwd.Replace("'", "''") & "';"
                ' With pooling off, disposing the connection closes the server session instead of
                ' returning it to a pool. Each call pays a full connect.
                s &= "Pooling=false;Connection Timeout=" & timeoutSec.ToString() & ";"
                conn = New MySqlConnection(s)
            Case DBProviderTypes.Oracle
                ' "Server/Database" → Data Source. A full connect descriptor pasted into
                ' "Database" (SERVICE_NAME/PORT, ADDRESS_LIST, PROTOCOL, DESCRIPTION nesting,
                ' or a "data source" property) or a value containing ":" is passed whole as the
                ' connection string builder's Data Source; otherwise host:port/service is
                ' composed, with "//" in front unless the host is localhost (a blank host
                ' means localhost) or already starts with "//".
                Dim connStr As String
                Dim dbUp As String = database.ToUpperInvariant()
                ' The keyword tests run on the upper-cased copy, so they ignore case. The ":" test
                ' uses the original value. Example: "dbhost:1521/ORCL" contains ":" and is used
                ' whole as the Data Source.
                If dbUp.Contains("(SERVICE_NAME") OrElse dbUp.Contains("PORT=") OrElse dbUp.Contains("ADDRESS_LIST") OrElse dbUp.Contains("PROTOCOL=") OrElse dbUp.Contains("(DESCRIPTION") OrElse dbUp.Contains("DATA SOURCE=") OrElse database.Contains(":") Then
                    Dim ecsb As New OracleConnectionStringBuilder
                    ecsb.DataSource = database : ecsb.UserID = If(user, "") : ecsb.Password = If(pwd, "")
                    ecsb.ConnectionTimeout = timeoutSec
                    connStr = ecsb.ConnectionString
                Else
                    Dim orHeader As String = "//"
                    ' A blank server becomes localhost. The next check then drops the "//" prefix,
                    ' as it does for a host that already starts with "//".
                    If server = "" Then server = "localhost"
                    If server.ToLowerInvariant() = "localhost" OrElse server.StartsWith("//") Then orHeader = ""
                    ' Example: server "dbhost", port 1521, database "ORCL" → Data
                    ' Source=//dbhost:1521/ORCL. With server "localhost" it becomes
                    ' localhost:1521/ORCL. Port 0 leaves the port out (the default listener port).
                    Dim ecsb As New OracleConnectionStringBuilder
                    ecsb.DataSource = ClassOracleDatabaseConnection_45.OracleDataSource(orHeader, server, port, database) : ecsb.UserID = If(user, "") : ecsb.Password = If(pwd, "")
                    ecsb.ConnectionTimeout = timeoutSec
                    connStr = ecsb.ConnectionString
                End If
                conn = New OracleConnection(connStr)
            Case DBProviderTypes.SQLite
                ' File path in "Database"; "Server" is unused
                conn = New SQLiteConnection("Data Source=" & database & ";")
            Case Else
                Return Nothing ' no standard native connect-and-test path for ODBC/Access
        End Select
        Try
            ' Only here does the connection become usable. The caller owns the returned open
            ' connection and must dispose it, which every caller does with Using.
            conn.Open() ' an unreachable host errors within the connect timeout set above
        Catch
            ' The failed connection is disposed before the exception continues, because the caller
            ' never receives the object. Throw with no argument keeps the original exception and
            ' stack trace.
            conn.Dispose()
            Throw
        End Try
        Return conn
    End Function

    ' Map a logical column type ("int", "key", or "char") to the provider's SQL type.
    Friend Function GenericSqlType(ByVal provider As DBProviderTypes, ByVal logical As String) As String
        ' The logical name is matched case-sensitively, so "INT" falls to Case Else and gets the
        ' unbounded text type.
        Select Case logical
            Case "int"
                Select Case provider
                    Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer, _
                         DBProviderTypes.mySQL, DBProviderTypes.MariaDB : Return "INT"
                    Case DBProviderTypes.Oracle : Return "NUMBER(10)"
                    Case DBProviderTypes.MSAccess, DBProviderTypes.ODBC : Return "INTEGER"
                    ' Access, ODBC and every other provider also get INTEGER.
                    Case Else : Return "INTEGER"
                End Select
            Case "key"
                Select Case provider
                    ' Key columns get a bounded length because they become the primary key. SQL
                    ' Server cannot index NVARCHAR(MAX), and Oracle cannot index CLOB.
                    Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer : Return "NVARCHAR(400)"
                    Case DBProviderTypes.mySQL, DBProviderTypes.PostgreSQL, _
                         DBProviderTypes.MariaDB, DBProviderTypes.Redshift : Return "VARCHAR(400)"
                    Case DBProviderTypes.Oracle : Return "VARCHAR2(400)"
                    ' SQLite, Access, ODBC and other providers fall back to TEXT for keys.
                    Case Else : Return "TEXT"
                End Select
            Case Else ' "char" and anything unrecognized
                Select Case provider
                    ' Non-key text uses unbounded types: NVARCHAR(MAX) on SQL Server, CLOB on
                    ' Oracle, TEXT elsewhere.
                    Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer : Return "NVARCHAR(MAX)"
                    Case DBProviderTypes.Oracle : Return "CLOB"
                    Case Else : Return "TEXT"
                End Select
        End Select
    End Function

    ' Update serving: DDL bootstrap + upsert + query on a target database.
    ' Values are passed as bound parameters - no string concatenation of data.

    ' Create the table when (and only when) it doesn't exist yet. cols are (name, logical
    ' type) pairs; keyCol becomes NOT NULL + PRIMARY KEY. Existing tables are never
    ' altered. Returns "" on success, else an error message.
    Friend Function EnsureTable(ByVal t As DBTarget, ByVal tableName As String, ByVal cols As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, String)), ByVal keyCol As String) As String
        Try
            ' Connect, probe and CREATE errors all end in the outer Catch and come back as the
            ' message string.
            Using conn = OpenConn(t.Provider, t.Server, t.Database, t.Port, t.User, t.Pwd, t.UseWinAuth, t.TrustCert, t.TimeoutSec)
                If conn Is Nothing Then Return "MADB provider " & t.Provider.ToString() & " is not supported."
                Dim tbl As String = QuoteTable(t.Provider, tableName)
                ' Existence probe: a SELECT of the key column that returns no rows fails only
                ' when the table (or its key column) is missing.
                Dim exists As Boolean = True
                Dim probe As DbCommand = conn.CreateCommand
                ' Example on SQL Server: "SELECT [Id] FROM [Alarms] WHERE 1 = 0". This returns no
                ' rows but fails if the table or its key column is missing.
                probe.CommandText = "SELECT " & QuoteId(t.Provider, keyCol) & " FROM " & tbl & WhereFalse(t.Provider)
                Try
                    ' The reader is opened and disposed at once, and no rows are read.
                    Using probe.ExecuteReader() : End Using
                Catch
                    ' Any failure counts as "missing", including permission errors. The CREATE
                    ' TABLE then runs, and its own error is what gets returned.
                    exists = False
                End Try
                If exists Then Return "" ' already there - never touched
                Dim defs As New System.Collections.Generic.List(Of String)
                For Each kv In cols
                    Dim sqlType As String = GenericSqlType(t.Provider, kv.Value)
                    Dim def As String = QuoteId(t.Provider, kv.Key) & " " & sqlType
                    ' The key match ignores case, so a cols entry "id" still gets NOT NULL when
                    ' keyCol is "ID".
                    If String.Equals(kv.Key, keyCol, System.StringComparison.OrdinalIgnoreCase) Then def &= " NOT NULL"
                    defs.Add(def)
                Next
                ' The primary key is added as a table constraint after all column definitions.
                defs.Add("PRIMARY KEY (" & QuoteId(t.Provider, keyCol) & ")")
                Dim cmd As DbCommand = conn.CreateCommand
                ' Example on SQL Server, with cols (Id, key) and (Name, char) and keyCol Id:
                ' CREATE TABLE [T] ([Id] NVARCHAR(400) NOT NULL, [Name] NVARCHAR(MAX), PRIMARY KEY
                ' ([Id])).
                cmd.CommandText = "CREATE TABLE " & tbl & " (" & String.Join(", ", defs) & ")"
                cmd.ExecuteNonQuery()
                Return ""
            End Using
        Catch ex As System.Exception
            Return ex.Message
        End Try
    End Function

    Private Function WhereFalse(ByVal provider As DBProviderTypes) As String
        ' Every provider gets the same always-false predicate, and the provider argument does not
        ' change the result.
        Return " WHERE 1 = 0"
    End Function

    ' Update path: UPDATE the keyed row; if it matched nothing, INSERT it. "" on success.
    Friend Function UpsertRow(ByVal t As DBTarget, ByVal tableName As String, ByVal keyCol As String, ByVal row As System.Collections.Generic.Dictionary(Of String, Object)) As String
        ' ContainsKey uses the dictionary's own comparer, so keyCol must match a row key under
        ' that comparer.
        If row Is Nothing OrElse Not row.ContainsKey(keyCol) Then Return "Upsert row is missing its key column."
        Dim m As String = If(t.Provider = DBProviderTypes.Oracle, ":", "@")
        Dim tbl As String = QuoteTable(t.Provider, tableName)
        Try
            Using conn = OpenConn(t.Provider, t.Server, t.Database, t.Port, t.User, t.Pwd, t.UseWinAuth, t.TrustCert, t.TimeoutSec)
                If conn Is Nothing Then Return "MADB provider " & t.Provider.ToString() & " is not supported."
                ' The key column is excluded case-insensitively, so it is never written in the SET
                ' list.
                Dim nonKey As System.Collections.Generic.List(Of String) = System.Linq.Enumerable.ToList(System.Linq.Enumerable.Where(row.Keys, Function(k) Not String.Equals(k, keyCol, StringComparison.OrdinalIgnoreCase)))
                Dim affected As Integer = 0
                If nonKey.Count > 0 Then
                    Dim upCmd As DbCommand = conn.CreateCommand
                    ' Example on SQL Server, with keyCol "Id" and row {Id, Name}: UPDATE [T] SET
                    ' [Name] = @p_Name WHERE [Id] = @p_Id. Parameter names are "p_" plus the raw
                    ' row key.
                    upCmd.CommandText = "UPDATE " & tbl & " SET " & String.Join(", ", System.Linq.Enumerable.Select(nonKey, Function(k) QuoteId(t.Provider, k) & " = " & m & "p_" & k)) & _
                                        " WHERE " & QuoteId(t.Provider, keyCol) & " = " & m & "p_" & keyCol
                    For Each k As String In nonKey
                        AddParam(upCmd, "p_" & k, row(k))
                    Next
                    AddParam(upCmd, "p_" & keyCol, row(keyCol))
                    ' ExecuteNonQuery returns the number of rows the UPDATE matched.
                    affected = upCmd.ExecuteNonQuery()
                End If
                ' With no non-key columns the UPDATE is skipped and affected stays 0, so an INSERT
                ' is always tried. If that key already exists, the database's primary-key error
                ' comes back as the message.
                If affected > 0 Then Return "" ' row existed and is now current
                ' The INSERT writes every row key, including the key column, with the same "p_"
                ' parameter naming.
                Dim all As List(Of String) = System.Linq.Enumerable.ToList(row.Keys)
                Dim insCmd As DbCommand = conn.CreateCommand
                insCmd.CommandText = "INSERT INTO " & tbl & " (" & String.Join(", ", System.Linq.Enumerable.Select(all, Function(k) QuoteId(t.Provider, k))) & _
                                     ") VALUES (" & String.Join(", ", System.Linq.Enumerable.Select(all, Function(k) m & "p_" & k)) & ")"
                For Each k As String In all
                    AddParam(insCmd, "p_" & k, row(k))
                Next
                insCmd.ExecuteNonQuery()
                Return ""
            End Using
        Catch ex As System.Exception
            Return ex.Message
        End Try
    End Function

    ' Append path: insert only rows whose key isn't present yet (preserves history already
    ' in the target). Returns count inserted via 'inserted'; "" on success, else message.
    Friend Function InsertMissingRows(ByVal t As DBTarget, ByVal tableName As String, ByVal keyCol As String, ByVal rows As System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object)), ByRef inserted As Integer) As String
        ' Reset first, so a caller sees 0 when connecting fails. After a failure partway through
        ' the loop, it holds the number inserted before the failure.
        inserted = 0
        Dim m As String = If(t.Provider = DBProviderTypes.Oracle, ":", "@")
        Dim tbl As String = QuoteTable(t.Provider, tableName)
        Try
            Using conn = OpenConn(t.Provider, t.Server, t.Database, t.Port, t.User, t.Pwd, t.UseWinAuth, t.TrustCert, t.TimeoutSec)
                If conn Is Nothing Then Return "MADB provider " & t.Provider.ToString() & " is not supported."
                Dim existing As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim selCmd As DbCommand = conn.CreateCommand
                ' All key values in the table are loaded into memory in a single read before any
                ' insert.
                selCmd.CommandText = "SELECT " & QuoteId(t.Provider, keyCol) & " FROM " & tbl
                Using r As DbDataReader = selCmd.ExecuteReader()
                    While r.Read()
                        ' Keys are compared as ToString text, ignoring case, so a stored 42 and a
                        ' row key "42" count as the same. NULL keys in the table are ignored.
                        If Not r.IsDBNull(0) Then existing.Add(r.GetValue(0).ToString())
                    End While
                End Using
                For Each row In rows
                    ' Rows without the key column are skipped. A key value of Nothing makes
                    ' ToString throw, which ends the loop and returns that message.
                    If Not row.ContainsKey(keyCol) OrElse existing.Contains(row(keyCol).ToString()) Then Continue For
                    Dim all As List(Of String) = System.Linq.Enumerable.ToList(row.Keys)
                    Dim insCmd As DbCommand = conn.CreateCommand
                    insCmd.CommandText = "INSERT INTO " & tbl & " (" & String.Join(", ", System.Linq.Enumerable.Select(all, Function(k) QuoteId(t.Provider, k))) & _
                                         ") VALUES (" & String.Join(", ", System.Linq.Enumerable.Select(all, Function(k) m & "p_" & k)) & ")"
                    For Each k As String In all
                        AddParam(insCmd, "p_" & k, row(k))
                    Next
                    insCmd.ExecuteNonQuery()
                    inserted += 1
                    ' Recording the new key means a later row with the same key in this batch is
                    ' skipped instead of failing on the primary key.
                    existing.Add(row(keyCol).ToString())
                Next
                Return ""
            End Using
        Catch ex As System.Exception
            Return ex.Message
        End Try
    End Function

    ' Query path: rows matching column-equality filters, ordered newest-first, capped.
    Friend Function QueryRows(ByVal t As DBTarget, ByVal tableName As String, ByVal whereEquals As System.Collections.Generic.List(Of System.Collections.Generic.KeyValuePair(Of String, Object)), ByVal orderCol As String, ByVal limit As Integer) As System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        Dim rows As New System.Collections.Generic.List(Of System.Collections.Generic.Dictionary(Of String, Object))
        ' Example: a limit of 0 or 200000 becomes 10000, while 100000 is kept.
        If limit <= 0 OrElse limit > 100000 Then limit = 10000
        Dim m As String = If(t.Provider = DBProviderTypes.Oracle, ":", "@")
        Dim whereSql As String = ""
        If Not whereEquals Is Nothing AndAlso whereEquals.Count > 0 Then
            ' The filters are ANDed equality tests, with parameter names "w_" plus the column
            ' name. A Nothing value binds as DBNull, and "= NULL" matches no row in SQL.
            whereSql = " WHERE " & String.Join(" AND ", System.Linq.Enumerable.Select(whereEquals, Function(kv) QuoteId(t.Provider, kv.Key) & " = " & m & "w_" & kv.Key))
        End If
        Using conn = OpenConn(t.Provider, t.Server, t.Database, t.Port, t.User, t.Pwd, t.UseWinAuth, t.TrustCert, t.TimeoutSec)
            If conn Is Nothing Then Return rows
            Dim cmd As DbCommand = conn.CreateCommand
            cmd.CommandText = BuildSelectWhere(t.Provider, tableName, whereSql, orderCol, limit)
            If Not whereEquals Is Nothing Then
                For Each kv In whereEquals
                    ' Each filter value is bound in the same order and with the same names as the
                    ' WHERE clause built above.
                    AddParam(cmd, "w_" & kv.Key, kv.Value)
                Next
            End If
            ' Values are normalised as in ReadRecentRows: DBNull becomes Nothing and a Date
            ' becomes "yyyy-MM-dd HH:mm:ss" text.
            Using rdr As DbDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    Dim r As New System.Collections.Generic.Dictionary(Of String, Object)
                    For i As Integer = 0 To rdr.FieldCount - 1
                        Dim v As Object = rdr.GetValue(i)
                        If v Is DBNull.Value Then
                            v = Nothing
                        ElseIf TypeOf v Is Date Then
                            v = CDate(v).ToString("yyyy-MM-dd HH:mm:ss")
                        End If
                        r(rdr.GetName(i)) = v
                    Next
                    rows.Add(r)
                End While
            End Using
        End Using
        Return rows
    End Function

    Private Function BuildSelectWhere(ByVal provider As DBProviderTypes, ByVal tableName As String, ByVal whereSql As String, ByVal orderCol As String, ByVal limit As Integer) As String
        Dim tbl As String = QuoteTable(provider, tableName)
        ' A blank order column adds no ORDER BY, so rows come back in whatever order the provider
        ' returns them.
        Dim ob As String = If(String.IsNullOrWhiteSpace(orderCol), "", " ORDER BY " & QuoteId(provider, orderCol) & " DESC")
        Select Case provider
            Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer
                Return "SELECT TOP " & limit.ToString() & " * FROM " & tbl & whereSql & ob
            Case DBProviderTypes.Oracle
                Dim inner As String = "SELECT * FROM " & tbl & whereSql & ob
                ' Oracle always wraps the query, so ROWNUM caps the filtered and sorted rows
                ' rather than rows taken before sorting.
                Return "SELECT * FROM (" & inner & ") WHERE ROWNUM <= " & limit.ToString()
            Case Else
                ' Example on PostgreSQL, with filter Id and order Ts: SELECT * FROM "T" WHERE "Id"
                ' = @w_Id ORDER BY "Ts" DESC LIMIT 10000.
                Return "SELECT * FROM " & tbl & whereSql & ob & " LIMIT " & limit.ToString()
        End Select
    End Function

    Private Sub AddParam(ByVal cmd As DbCommand, ByVal name As String, ByVal value As Object)
        Dim p As DbParameter = cmd.CreateParameter()
        p.ParameterName = name
        ' Nothing is sent as DBNull, so the driver binds SQL NULL. Other values are bound with the
        ' type the provider infers from the .NET value.
        p.Value = If(value Is Nothing, DBNull.Value, value)
        cmd.Parameters.Add(p)
    End Sub

End Module
