' Turns tag values into compact JSON strings, one per row, shaped by the configured Snowflake
' column map, and builds a text signature of the Snowflake settings. FormatSnowflakeRows resolves
' the map once per call through ResolveSnowflakeColumnMap, then fills a fresh JObject for each tag
' through ApplyFieldMappings. ResolveSnowflakeColumnMap keeps the last logged map in
' m_SnowflakeReportedMap across calls, so it logs the mapped field names only when the map
' changes. SnowflakeConfigSignature turns every listed setting into text and joins the pieces, so
' a change to any of them gives a different string.
Imports System.Xml.Serialization
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NormeTra.UaClient
Imports ToolboxVB


Partial Public Class ClassDriverInterfaceRuntime

#Region "Snowflake Formatting"

    Private Function FormatSnowflakeRows(ByVal tagValues As List(Of Object)) As String()
        ' Null or empty input returns an empty array before the column map is parsed.
        If tagValues Is Nothing OrElse tagValues.Count = 0 Then Return Array.Empty(Of String)()

        ' Resolved once per batch and reused for every tag in the loop.
        Dim resolved = ResolveSnowflakeColumnMap()
        If resolved Is Nothing OrElse resolved.Count = 0 Then
            ' Column map was mandatory; the UI/validator already surfaced this. Skip quietly at runtime.
            Return Array.Empty(Of String)()
        End If

        Dim result As New List(Of String)(tagValues.Count)

        For Each tagObject In tagValues
            Try
                Dim rawTag = TryCast(tagObject, ClassClientTagData)
                ' Items that are not ClassClientTagData are dropped without logging, so the result
                ' can hold fewer rows than the input.
                If rawTag Is Nothing Then Continue For

                Dim row As New JObject()
                Dim customProperties = FetchCustomPropertiesForTag(resolved, rawTag.TagName)
                ' A new context is built for each tag, so nothing carries from one row into the
                ' next.
                Dim schemaContext = NewSchemaFormatContext(Nothing, False, Nothing, 1, Nothing)
                ApplyFieldMappings(row, resolved, rawTag, Nothing, customProperties, schemaContext)

                ' Formatting.None writes each row as single-line JSON, so each array element is
                ' exactly one row.
                result.Add(row.ToString(Formatting.None))
            Catch ex As EmptyVariableException
                ' Only this tag is lost and the loop goes on with the next one. The key is built
                ' from the message alone, not from the tag name, so tags that fail with the same
                ' message share one key.
                LogSchemaProblemOnce($"tag|{ex.Message}", $"Tag {ex.TagName} is not sent: {ex.Message}.", NameOf(FormatSnowflakeRows))
            Catch ex As Exception
                ' Any other failure is logged with a stack frame, and only this tag's row is left
                ' out.
                OASLogs.LogSystemErrorWithStack(0, True, "Snowflake", m_Name, NameOf(FormatSnowflakeRows), 1, $"Error building Snowflake row: {ex.Message}", False, False, "", New StackFrame(0, True))
            End Try
        Next

        Return result.ToArray()
    End Function

    Private Function ResolveSnowflakeColumnMap() As JArray
        ' The column map is mandatory; NULL / empty means configuration issue, not a "use the tag
        ' object as raw JSON" trigger. Zero rows come out if it isn't set.
        Dim jsonColumns = SnowflakeColumnContracts.ParseColumns(m_Snowflake_ColumnMap)
        ' A null or empty parse returns Nothing, which FormatSnowflakeRows turns into zero rows.
        If jsonColumns Is Nothing OrElse jsonColumns.Count = 0 Then Return Nothing

        ' Normalising comes before the signature is taken, so the change check compares normalised
        ' maps.
        SnowflakeColumnContracts.NormaliseFieldTypes(jsonColumns)

        Dim reportedMapSignature = jsonColumns.ToString(Formatting.None)
        ' Compares the compact JSON of the map with the last one seen. If the same map arrives on
        ' every batch, it is logged once. The field is updated even when transaction logging is
        ' off.
        If m_SnowflakeReportedMap <> reportedMapSignature Then
            m_SnowflakeReportedMap = reportedMapSignature
            If OASLogs.m_LogTransactionsSnowflake Then OASLogs.LogCustomString($"Driver-{m_Name}", $"Snowflake rows will be built from {jsonColumns.Count.ToString} mapped columns: {String.Join(", ", jsonColumns.Select(Function(t) t.Value(Of String)("fieldName")))}")
        End If

        Return jsonColumns
    End Function

    ' Every property that influences the runtime client identity must be reflected in this signature.
    Private Function SnowflakeConfigSignature() As String
        ' The NUL separator keeps neighbouring values apart. For example, "ab" followed by "c" and
        ' "a" followed by "bc" give different signatures.
        Return String.Join(ControlChars.NullChar, {
            SFRuntimeSig(m_Snowflake_TransportType),
            SFRuntimeSig(m_Snowflake_AccountIdentifier),
            SFRuntimeSig(m_Snowflake_AccountHostOverride),
            SFRuntimeSig(m_Snowflake_User),
            SFRuntimeSig(m_Snowflake_AuthType),
            SFRuntimeSig(m_Snowflake_PrivateKeyPem),
            SFRuntimeSig(m_Snowflake_PrivateKeyPath),
            SFRuntimeSig(m_Snowflake_PrivateKeyPassphrase),
            SFRuntimeSig(m_Snowflake_ProgrammaticAccessToken),
            SFRuntimeSig(m_Snowflake_IngestHostOverride),
            SFRuntimeSig(m_Snowflake_Database),
            SFRuntimeSig(m_Snowflake_SchemaName),
            SFRuntimeSig(m_Snowflake_Table),
            SFRuntimeSig(m_Snowflake_Pipe),
            SFRuntimeSig(m_Snowflake_ChannelName),
            SFRuntimeSig(m_Snowflake_CreateTableIfMissing),
            SFRuntimeSig(m_Snowflake_FailOnUncommittedRows),
            SFRuntimeSig(m_Snowflake_ColumnMap),
            SFRuntimeSig(m_Snowflake_MaxRequestBytes),
            SFRuntimeSig(m_Snowflake_MaxLatencyMs),
            SFRuntimeSig(m_Snowflake_Compression),
            SFRuntimeSig(m_Snowflake_RequestTimeoutMs),
            SFRuntimeSig(m_Snowflake_MaxRetries),
            SFRuntimeSig(m_Snowflake_RetryBackoffMs),
            SFRuntimeSig(m_Snowflake_EnableValidation),
            SFRuntimeSig(m_Snowflake_ValidationInterval),
            SFRuntimeSig(m_Snowflake_ValidationErrorAction),
            SFRuntimeSig(m_Snowflake_Validation_RowsInserted),
            SFRuntimeSig(m_Snowflake_Validation_RowsInsertedTag),
            SFRuntimeSig(m_Snowflake_Validation_RowsErrorCount),
            SFRuntimeSig(m_Snowflake_Validation_RowsErrorCountTag),
            SFRuntimeSig(m_Snowflake_Validation_LastErrorMessage),
            SFRuntimeSig(m_Snowflake_Validation_LastErrorMessageTag),
            SFRuntimeSig(m_Snowflake_Validation_LatencyMs),
            SFRuntimeSig(m_Snowflake_Validation_LatencyMsTag),
            SFRuntimeSig(m_Snowflake_Validation_LastCommittedOffset),
            SFRuntimeSig(m_Snowflake_Validation_LastCommittedOffsetTag),
            SFRuntimeSig(m_Snowflake_Failover_AccountIdentifier),
            SFRuntimeSig(m_Snowflake_Failover_AccountHostOverride),
            SFRuntimeSig(m_Snowflake_Failover_User),
            SFRuntimeSig(m_Snowflake_Failover_PrivateKeyPem),
            SFRuntimeSig(m_Snowflake_Failover_PrivateKeyPath),
            SFRuntimeSig(m_Snowflake_Failover_PrivateKeyPassphrase),
            SFRuntimeSig(m_Snowflake_Failover_ProgrammaticAccessToken),
            SFRuntimeSig(m_Snowflake_Failover_Database),
            SFRuntimeSig(m_Snowflake_Failover_SchemaName),
            SFRuntimeSig(m_Snowflake_Failover_Table),
            SFRuntimeSig(m_Snowflake_Failover_Pipe)})
    End Function

    ''' <summary>
    ''' Nothing becomes "", so a setting left as Nothing and one set to an empty string add the same
    ''' text to the signature.
    ''' </summary>
    Private Shared Function SFRuntimeSig(ByVal Value As Object) As String
        If Value Is Nothing Then Return ""
        Return Value.ToString()
    End Function


#End Region


End Class
