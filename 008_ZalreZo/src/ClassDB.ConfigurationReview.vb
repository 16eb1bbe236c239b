Partial Public Class ClassDB
    Implements System.Runtime.Serialization.ISerializable

    ' ================= Configuration review (Config Check parity) =================
    ' Verify the configured table. Its output is a disposition, not a bare status:
    ' a missing table/column is a warning when "Create Table And Fields" will fix it at
    ' run time and an error when it won't, so this reports state plus whether FENREVEL will
    ' create and add fields to the table.
    Friend Function VerifyTable() As Object
        ' Every path returns an anonymous object with a .status and .message, and only some paths
        ' add .tableExists or .missing, so callers must not assume those two members exist.
        ' Failures come back as an "error" status rather than an exception.
        Try
            If Not m_LogToDB Then Return New With {.status = "inactive", .message = "Log to Database is not enabled for this logging group."}
            ' Stored-procedure mode is checked before the query-string and tag-name checks, so a
            ' procedure group is always judged by the procedure rules. In that mode the Table
            ' field holds the procedure name.
            If m_StoredProcedureLogging Then Return VerifyStoredProcedure()
            If m_UseTagValueForQueryString Then Return New With {.status = "unsupported", .message = "This group uses a custom query string (not a direct table), so there’s no fixed column map to verify."}
            If m_UseTagValueForTableName OrElse m_UseTagValueForDatabaseName OrElse m_UseTagValueForDBServerName Then Return New With {.status = "unsupported", .message = "This group’s " & If(m_UseTagValueForTableName, "table name", If(m_UseTagValueForDatabaseName, "database name", "database server name")) & " comes from a tag at runtime, so the target can’t be verified from the saved configuration."}

            Select Case m_DBProvider
                Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer,
                     DBProviderTypes.Oracle, DBProviderTypes.mySQL, DBProviderTypes.PostgreSQL,
                     DBProviderTypes.MariaDB, DBProviderTypes.SQLite, DBProviderTypes.Redshift
                    ' Providers with a fixed table schema; verified below.
                Case Else
                    Return New With {.status = "unsupported", .message = "Table verification isn't available for " & m_DBProvider.ToString() & " — it has no fixed table schema."}
            End Select

            ' This stops before any connection is attempted.
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No table name is set for this logging group."}

            ' The columns FENREVEL will write, per this group's field map (built-ins + mapped fields).
            Dim expectedColumns As New List(Of String)
            ' A built-in column is expected only when its switch is on and its name is non-empty.
            If m_UseDateAndTimeField AndAlso Not String.IsNullOrEmpty(m_DateTimeFieldName) Then expectedColumns.Add(m_DateTimeFieldName)
            If m_UseMilliSecondFieldName AndAlso Not String.IsNullOrEmpty(m_MilliSecondFieldName) Then expectedColumns.Add(m_MilliSecondFieldName)
            If m_UseMicroSecondFieldName AndAlso Not String.IsNullOrEmpty(m_MicroSecondFieldName) Then expectedColumns.Add(m_MicroSecondFieldName)
            If m_UseNanoSecondFieldName AndAlso Not String.IsNullOrEmpty(m_NanoSecondFieldName) Then expectedColumns.Add(m_NanoSecondFieldName)
            If m_DBFieldsArray IsNot Nothing Then
                For Each f As ClassDBField In m_DBFieldsArray
                    ' Null entries and fields without a database name are skipped rather than
                    ' reported.
                    If f IsNot Nothing AndAlso Not String.IsNullOrEmpty(f.DBFieldName) Then expectedColumns.Add(f.DBFieldName)
                Next
            End If

            ' Read the existing table's columns with the same connection plumbing the logger uses,
            ' then compare case-insensitively against the expected column set.
            Dim port As Integer = 0
            ' SQLite has no case here, so its port stays 0. Only server-based providers need a
            ' port.
            Select Case m_DBProvider
                Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer : port = m_SQLServerPort
                Case DBProviderTypes.Oracle : port = m_OraclePort
                Case DBProviderTypes.mySQL : port = m_mySQLPort
                Case DBProviderTypes.MariaDB : port = m_MariaDBPort
                Case DBProviderTypes.PostgreSQL : port = m_PostgreSQLPort
                Case DBProviderTypes.Redshift : port = m_RedshiftPort
            End Select
            Dim actualColumns As List(Of String)
            Try
                actualColumns = DBConnectionTester.ReadTableColumns(m_DBProvider, m_DBServerName, m_DatabaseName,
                                   port, m_DBUserName, m_DBPassword, m_UseWinNTAuthentication,
                                   m_TrustServerCertificate, m_ConnectTimeout, m_TableName)
            Catch ex As Exception
                ' A failed schema read is an error even when Create Table And Fields is on,
                ' because nothing could be compared.
                Return New With {.status = "error", .message = "Couldn't read the table schema: " & ex.Message}
            End Try

            ' Write the verification disposition: error if the table won't be created at run
            ' time, warning if FENREVEL will fix it.
            Dim note As String = If(m_CreateAndVerifyTable,
                " Create Table And Fields is on, so FENREVEL will fix this on the next log.",
                " Create Table And Fields is OFF, so this won't be logged until the database is corrected.")

            ' An empty column list is read as "table not found". A reachable table that reports no
            ' columns therefore gets the same result as a missing one.
            If actualColumns.Count = 0 Then
                ' When the table is absent, every expected column is reported as missing. Whether
                ' that is a warning or an error depends only on Create Table And Fields.
                Return New With {.status = If(m_CreateAndVerifyTable, "warning", "error"), .tableExists = False, .missing = expectedColumns.ToArray(),
                        .message = "Table """ & m_TableName & """ was not found in the database." & note}
            End If

            ' Names compare ignoring case, so "TimeStamp" in the map matches "timestamp" in the
            ' database.
            Dim existing As New HashSet(Of String)(actualColumns, StringComparer.OrdinalIgnoreCase)
            Dim missing As New List(Of String)
            For Each c As String In expectedColumns
                If Not existing.Contains(c) Then missing.Add(c)
            Next
            If missing.Count = 0 Then
                Return New With {.status = "ok", .tableExists = True, .message = "Table """ & m_TableName & """ exists and all " & expectedColumns.Count.ToString() & " mapped column(s) are present."}
            Else
                Return New With {.status = If(m_CreateAndVerifyTable, "warning", "error"), .tableExists = True, .missing = missing.ToArray(),
                        .message = missing.Count.ToString() & " mapped column(s) missing from """ & m_TableName & """: " &
                        String.Join(", ", missing) & "." & note}
            End If
        Catch ex As Exception
            ' The outer handler turns any unexpected failure into an "error" result.
            Return New With {.status = "error", .message = "Error verifying the table: " & ex.Message}
        End Try
    End Function

    ' Classify a field's FENREVEL data type for binding-compatibility against a procedure parameter.
    Private Shared Function DBFieldKind(ByVal t As ClassFENREVELProperties.DataTypeDBTypes) As String
        Select Case t
            Case ClassFENREVELProperties.DataTypeDBTypes.StringData, ClassFENREVELProperties.DataTypeDBTypes.NChar,
                 ClassFENREVELProperties.DataTypeDBTypes.Varchar, ClassFENREVELProperties.DataTypeDBTypes.NVarchar : Return "text"
            Case ClassFENREVELProperties.DataTypeDBTypes.BooleanData : Return "bool"
            Case ClassFENREVELProperties.DataTypeDBTypes.DateTimeData : Return "datetime"
            Case ClassFENREVELProperties.DataTypeDBTypes.Guid : Return "guid"
            ' Every type not listed above, including unrecognised enum values, is treated as
            ' numeric.
            Case Else : Return "numeric"
        End Select
    End Function

    ' Classify a database-reported parameter type name so a text-vs-numeric mismatch is
    ' flaggable, case-insensitively. Character/LOB families -> "text"; anything else
    ' -> "nontext"; empty -> "" (no flag).
    Private Shared Function DbParameterTypeKind(ByVal dbTypeName As String) As String
        ' A Nothing type name is treated like an empty one and returns "".
        Dim t As String = If(dbTypeName, "").ToLowerInvariant()
        If t = "" Then Return ""
        ' This is a substring match. "nvarchar(max)", "character varying" and "clob" all count as
        ' text. A name with none of these substrings, such as "xml" or "uniqueidentifier", counts
        ' as non-text.
        If t.Contains("char") OrElse t.Contains("text") OrElse t.Contains("clob") OrElse t.Contains("string") Then Return "text"
        Return "nontext"
    End Function

    ' Verify the configured stored procedure: it exists on the database, and the group's field
    ' map binds cleanly to its parameters (every parameter fed; same type family). "Create Table"
    ' doesn't apply to a procedure (FENREVEL never creates one); Test Connection confirms reachability.
    Friend Function VerifyStoredProcedure() As Object
        Try
            ' Stored-procedure verification covers the SQL Server family, Oracle, MySQL, MariaDB,
            ' PostgreSQL and Redshift.
            Select Case m_DBProvider
                Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer,
                     DBProviderTypes.Oracle, DBProviderTypes.mySQL, DBProviderTypes.PostgreSQL,
                     DBProviderTypes.MariaDB, DBProviderTypes.Redshift
                    ' Verified below.
                Case Else
                    Return New With {.status = "unsupported", .message = "Stored-procedure verification isn't available for " & m_DBProvider.ToString() & "."}
            End Select

            ' For a procedure, the name check runs before any connection is opened.
            If String.IsNullOrWhiteSpace(m_TableName) Then Return New With {.status = "error", .message = "No stored procedure name is set (the Table field holds the procedure name in stored-procedure mode)."}

            Dim expectedParams As New List(Of String)
            Dim expectedKind As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ' This keeps the first kind registered for a name, compared ignoring case, and skips
            ' blank names. Because of the call order, a mapped field named DBTransactionID keeps
            ' the "numeric" kind given here.
            Dim addExpected = Sub(nm As String, ky As String)
                                  If nm Is Nothing OrElse nm.Trim() = "" Then Return
                                  If Not expectedKind.ContainsKey(nm) Then expectedParams.Add(nm) : expectedKind(nm) = ky
                              End Sub
            If m_EnableTransactionIDProcessing Then addExpected("DBTransactionID", "numeric")
            If m_UseDateAndTimeField Then addExpected(m_DateTimeFieldName, "datetime")
            ' The sub-second fields are tagged "datetime". Only the text versus non-text split is
            ' compared later, so any non-text kind gives the same result.
            If m_UseMilliSecondFieldName Then addExpected(m_MilliSecondFieldName, "datetime")
            If m_UseMicroSecondFieldName Then addExpected(m_MicroSecondFieldName, "datetime")
            If m_UseNanoSecondFieldName Then addExpected(m_NanoSecondFieldName, "datetime")
            If m_DBFieldsArray IsNot Nothing Then
                For Each f As ClassDBField In m_DBFieldsArray
                    If f IsNot Nothing Then addExpected(f.DBFieldName, DBFieldKind(f.DataType))
                Next
            End If

            ' Connection plumbing (same as VerifyTable's table-column read).
            Dim port As Integer = 0
            Select Case m_DBProvider
                Case DBProviderTypes.SQLServerDesktop_MDSE, DBProviderTypes.SQLServer : port = m_SQLServerPort
                Case DBProviderTypes.Oracle : port = m_OraclePort
                Case DBProviderTypes.mySQL : port = m_mySQLPort
                Case DBProviderTypes.MariaDB : port = m_MariaDBPort
                Case DBProviderTypes.PostgreSQL : port = m_PostgreSQLPort
                Case DBProviderTypes.Redshift : port = m_RedshiftPort
            End Select

            ' Does the procedure exist on the database?
            Dim procExists = DBConnectionTester.ProcedureExists(m_DBProvider, m_DBServerName, m_DatabaseName,
                                 port, m_DBUserName, m_DBPassword, m_UseWinNTAuthentication,
                                 m_TrustServerCertificate, m_ConnectTimeout, m_TableName)
            ' Only a Boolean False stops here as "not found". Any other result falls through to
            ' the parameter read.
            If TypeOf procExists Is Boolean AndAlso Not CBool(procExists) Then
                Return New With {.status = "error", .tableExists = False, .message = "Stored procedure """ & m_TableName & """ was not found in the database. Check the name — the Table field holds the procedure name in stored-procedure mode."}
            End If

            ' Read the procedure's parameters to compare against the group's field map.
            Dim dbParams As List(Of String())
            Try
                dbParams = DBConnectionTester.ReadProcedureParameters(m_DBProvider, m_DBServerName, m_DatabaseName,
                                   port, m_DBUserName, m_DBPassword, m_UseWinNTAuthentication,
                                   m_TrustServerCertificate, m_ConnectTimeout, m_TableName)
            Catch ex As Exception
                Return New With {.status = "error", .message = "Couldn't read the procedure's parameters: " & ex.Message}
            End Try
            ' An empty or absent parameter list is only a warning, since the existence check has
            ' already run.
            If dbParams Is Nothing OrElse dbParams.Count = 0 Then
                ' Un-readable here doesn't mean invalid — many providers don't expose parameter
                ' metadata. The exists-check already ran, so state that honestly as a partial.
                Return New With {.status = "warning", .message = "Stored procedure """ & m_TableName & """ exists, but its parameters couldn't be read on this provider to compare against the field map. Test Connection confirms reachability."}
            End If

            Dim dbParamMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each pp As String() In dbParams
                ' Each row is (name, type name). The first row for a name wins, and a row with no
                ' type gets "" so it is never type-flagged.
                If pp.Length > 0 AndAlso Not dbParamMap.ContainsKey(pp(0)) Then dbParamMap(pp(0)) = If(pp.Length > 1, pp(1), "")
            Next

            Dim missingParams As New List(Of String)
            Dim typeFlags As New List(Of String)
            For Each p As String In expectedParams
                If Not dbParamMap.ContainsKey(p) Then
                    missingParams.Add(p)
                    Continue For
                End If
                Dim ek = expectedKind(p)
                Dim dk = DbParameterTypeKind(dbParamMap(p))
                ' A flag is raised only when exactly one side is text. For example, numeric sent
                ' to "varchar(50)" is flagged, while bool sent to "int" or datetime sent to
                ' "datetime2" is not.
                If dk <> "" AndAlso (ek = "text") <> (dk = "text") Then
                    typeFlags.Add(p & " (group sends " & ek & ", procedure parameter is " & dbParamMap(p) & ")")
                End If
            Next
            ' Missing parameters are checked first and return an error. A procedure missing any
            ' parameter therefore never reports its type flags.
            If missingParams.Count > 0 Then
                Return New With {.status = "error", .tableExists = True, .missing = missingParams.ToArray(),
                        .message = "Stored procedure """ & m_TableName & """ is missing " & missingParams.Count.ToString() & " parameter(s) this group passes: " &
                        String.Join(", ", missingParams) & ". The call will fail until the procedure declares them."}
            End If
            If typeFlags.Count > 0 Then
                Return New With {.status = "warning", .tableExists = True, .message = "Stored procedure """ & m_TableName & """ has all " & expectedParams.Count.ToString() & " parameter(s), but " & typeFlags.Count.ToString() & " look type-incompatible: " & String.Join("; ", typeFlags) & "."}
            End If
            Return New With {.status = "ok", .tableExists = True, .message = "Stored procedure """ & m_TableName & """ exists and all " & expectedParams.Count.ToString() & " parameter(s) this group passes are present."}
        Catch ex As Exception
            ' The outer handler turns any unexpected failure into an "error" result.
            Return New With {.status = "error", .message = "Error verifying the stored procedure: " & ex.Message}
        End Try
    End Function

    ' Read-only Store & Forward state for this group: whether buffering to disk is on,
    ' how many buffered files this group currently has, and the group's discard switches.
    Friend Function GetSFStatus() As Object
        Dim count As Integer = 0
        Try
            ' The shared buffer table is locked while it is read. If the entry is absent, is not a
            ' List(Of Object), or the read throws, the count stays 0.
            SyncLock ModuleCommon.DataBufferFileNamesHashtable
                If ModuleCommon.DataBufferFileNamesHashtable.ContainsKey(m_Name) Then
                    Dim list = TryCast(ModuleCommon.DataBufferFileNamesHashtable(m_Name), System.Collections.Generic.List(Of Object))
                    If list IsNot Nothing Then count = list.Count
                End If
            End SyncLock
        Catch
        End Try
        ' storeToDisk is read from a shared setting, not a per-group one. The three discard
        ' switches are this group's own.
        Return New With {.storeToDisk = FENREVELStoreAndForward.StoreDataLogBufferToDisk, .bufferedFiles = count, .discardOnError = m_DoNotBufferOnError, .discardOnNull = m_DoNotBufferWhenNullsAreNotAllowedInDatabase, .discardOnPrimaryIndex = m_DoNotBufferOnPrimaryIndexFailure}
    End Function

    ' The destination server/database as configured — empty when the group doesn't log to a database,
    ' so the card's connection section doesn't render for CSV-only groups.
    Friend ReadOnly Property CfgDBServerName() As String
        Get
            ' This returns "" rather than the configured server when database logging is off, even
            ' if a server name is saved.
            If Not m_LogToDB Then Return ""
            Return If(m_DBServerName, "")
        End Get
    End Property
    Friend ReadOnly Property CfgDatabaseName() As String
        Get
            If Not m_LogToDB Then Return ""
            Return If(m_DatabaseName, "")
        End Get
    End Property

    ' The tag references enabled for this group, as (location, tagName) pairs: one for each
    ' option whose use-tag switch is on. Each tagName is the (possibly empty) configured
    ' reference. The per-field tags live in the field map (see GetFieldTypeMap).
    Friend Function GetActiveTagReferences() As List(Of String())
        Dim refs As New List(Of String())
        Try
            ' An entry is added whenever the switch is on, even if its tag name is empty. The
            ' label order here is the order callers receive.
            If m_UseTagValueForLoggingRate Then refs.Add({"Logging Rate tag", If(m_TagForLoggingRate, "")})
            If m_UseTagValueToChangePathForCSVFileName Then refs.Add({"CSV file path tag", If(m_TagForPathForCSVFileName, "")})
            If m_UseTagValueToChangeCSVFileName Then refs.Add({"CSV file name tag", If(m_TagForCSVFileName, "")})
            If m_UseTagValueForDBServerName Then refs.Add({"database server-name tag", If(m_TagForDBServerName, "")})
            If m_UseTagValueForDatabaseName Then refs.Add({"database-name tag", If(m_TagForDatabaseName, "")})
            If m_UseTagValueForTableName Then refs.Add({"table-name tag", If(m_TagForTableName, "")})
            If m_UseTagValueToActivateLogging Then refs.Add({"activate-logging tag", If(m_TagForActivateLogging, "")})
            If m_UseTagValueForQueryString Then refs.Add({"query-string tag", If(m_TagForQueryString, "")})
            If m_UseTagValueForConfirmation Then refs.Add({"confirmation tag", If(m_TagForConfirmation, "")})
            If m_UseTagValueForErrors Then refs.Add({"errors tag", If(m_TagForErrors, "")})
        Catch
        End Try
        Return refs
    End Function

    ' The group's field map — for each field, the DB field name in the target database, its data
    ' type, and a tag bound to that field (one row per bound tag).
    Friend Function GetFieldTypeMap() As List(Of String())
        Dim rows As New List(Of String())
        Try
            If m_DBFieldsArray IsNot Nothing Then
                For Each f As ClassDBField In m_DBFieldsArray
                    ' Fields with no tags produce no rows. A field with three tags produces three
                    ' rows that share the same name and type.
                    If f Is Nothing OrElse f.Tags Is Nothing Then Continue For
                    For Each t As String In f.Tags
                        ' The data type is written as its numeric enum value, not its name.
                        If Not String.IsNullOrEmpty(t) Then rows.Add({f.DBFieldName, CInt(f.DataType).ToString(), t})
                    Next
                Next
            End If
        Catch
        End Try
        Return rows
    End Function

    ' The distinct, non-empty tag names referenced by this group's field map (across every field's
    ' Tags), in first-seen order.
    Friend Function GetReferencedTags() As String()
        Dim seen As New List(Of String)
        Try
            If m_DBFieldsArray IsNot Nothing Then
                For Each f As ClassDBField In m_DBFieldsArray
                    If f Is Nothing OrElse f.Tags Is Nothing Then Continue For
                    For Each t As String In f.Tags
                        ' List.Contains compares ordinally, so "Tag1" and "tag1" are both kept.
                        ' Each check scans the whole list.
                        If Not String.IsNullOrEmpty(t) AndAlso Not seen.Contains(t) Then seen.Add(t)
                    Next
                Next
            End If
        Catch
        End Try
        Return seen.ToArray()
    End Function

    ' Configuration concerns for this logging group, from the shared logging-property validators.
    Friend Function GetConfigReviewIssues() As List(Of String())
        ' The validators pull values by key. An unknown key returns "", but a string field that is
        ' Nothing is passed through as Nothing, so both values can reach a validator.
        Return ConfigValidators.ValidateDBLoggingProps(
            Function(k As String) As String
                Select Case k
                    Case "LogToDB" : Return If(m_LogToDB, "True", "False")
                    Case "LogToCSV" : Return If(m_LogToCSV, "True", "False")
                    Case "DBProvider" : Return m_DBProvider.ToString()
                    Case "DBServerName" : Return m_DBServerName
                    Case "DatabaseName" : Return m_DatabaseName
                    Case "TableName" : Return m_TableName
                    Case "CSVFileName" : Return m_CSVFileName
                    Case "UseWinNTAuthentication" : Return If(m_UseWinNTAuthentication, "True", "False")
                    Case "DBUserName" : Return m_DBUserName
                    Case "UseTagValueToChangeCSVFileName" : Return If(m_UseTagValueToChangeCSVFileName, "True", "False")
                    ' The InfluxDB version is passed as its enum name via ToString.
                    Case "InfluxDBVersion" : Return m_InfluxDBVersion.ToString()
                    Case "InfluxDBUrl" : Return m_InfluxDBUrl
                    Case "InfluxDBBucket" : Return m_InfluxDBBucket
                    Case "InfluxDBOrg" : Return m_InfluxDBOrg
                    Case "InfluxDBToken" : Return m_InfluxDBToken
                    Case "Cluster" : Return m_Cluster
                    Case "AccessKey" : Return m_AccessKey
                    Case "SecretKey" : Return m_SecretKey
                    Case "Url" : Return m_Url
                    Case "OracleUseTNSNamesFile" : Return If(m_OracleUseTNSNamesFile, "True", "False")
                    Case "OracleTNSNamesFolder" : Return m_OracleTNSNamesFolder
                    Case "SQLServerPort" : Return m_SQLServerPort.ToString()
                    Case "OraclePort" : Return m_OraclePort.ToString()
                    Case "mySQLPort" : Return m_mySQLPort.ToString()
                    Case "MariaDBPort" : Return m_MariaDBPort.ToString()
                    Case "PostgreSQLPort" : Return m_PostgreSQLPort.ToString()
                    Case "CassandraPort" : Return m_CassandraPort.ToString()
                    Case "MongoDBPort" : Return m_MongoDBPort.ToString()
                    Case "InfluxDBPort" : Return m_InfluxDBPort.ToString()
                    Case Else : Return ""
                End Select
            End Function)
    End Function

End Class
