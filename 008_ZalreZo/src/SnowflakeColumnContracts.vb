' Defines the column-mapping contracts for writing tag data into Snowflake: preset mapping arrays
' kept as JSON text, the three metadata column sources, and shared helpers that parse, inspect and
' normalise mapping arrays. Each mapping is a JSON object with a fieldName, a snowflakeType and/or
' a fieldType, and a source plus source-specific keys such as tagProperty or hierarchyLevel. Text
' from PresetByName or from storage goes through ParseColumns to become a JArray.
' NormaliseFieldTypes, SnowflakeTypeFor, ColumnsNotIn and MetadataColumnName then read or rewrite
' that array. The class holds no state, and every helper that walks an array skips entries that
' are not JSON objects.
Imports Newtonsoft.Json.Linq

Friend NotInheritable Class SnowflakeColumnContracts

#Region "Preset map definitions (PRD-03 §3.1, §7.1)"

    ''' <summary>
    ''' Four columns, each read from a tag property. The value column is VARIANT with format as-is
    ''' and timestamp is TIMESTAMP_NTZ with iso8601, so NormaliseFieldTypes gives them the field
    ''' types union and string respectively.
    ''' </summary>
    Friend Const DefaultMapJson As String =
        "[" &
        "{""fieldName"":""id"",""snowflakeType"":""STRING"",""source"":""tag-property"",""tagProperty"":""TagPath""}," &
        "{""fieldName"":""value"",""snowflakeType"":""VARIANT"",""source"":""tag-property"",""tagProperty"":""Value"",""format"":""as-is""}," &
        "{""fieldName"":""quality"",""snowflakeType"":""BOOLEAN"",""source"":""tag-property"",""tagProperty"":""Quality""}," &
        "{""fieldName"":""timestamp"",""snowflakeType"":""TIMESTAMP_NTZ"",""source"":""tag-property"",""tagProperty"":""Timestamp"",""format"":""iso8601""}" &
        "]"

    ''' <summary>
    ''' Mixes tag-property columns with one column per hierarchyLevel through source hierarchy.
    ''' Value is written three times, as DOUBLE, as STRING with format force-string, and as BOOLEAN.
    ''' units and source_protocol use tagProperty Custom with customPropertyName Units or
    ''' DataSource, and group_path is ARRAY, which normalises to the field type array.
    ''' </summary>
    Friend Const Isa95LiteMapJson As String =
        "[" &
        "{""fieldName"":""ts"",""snowflakeType"":""TIMESTAMP_NTZ"",""source"":""tag-property"",""tagProperty"":""Timestamp"",""format"":""iso8601""}," &
        "{""fieldName"":""namespace_path"",""snowflakeType"":""STRING"",""source"":""tag-property"",""tagProperty"":""TagPath""}," &
        "{""fieldName"":""tag_name"",""snowflakeType"":""STRING"",""source"":""tag-property"",""tagProperty"":""TagName""}," &
        "{""fieldName"":""group_path"",""snowflakeType"":""ARRAY"",""source"":""tag-property"",""tagProperty"":""GroupPath""}," &
        "{""fieldName"":""enterprise"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""Enterprise""}," &
        "{""fieldName"":""site"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""Site""}," &
        "{""fieldName"":""site_id"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""SiteID""}," &
        "{""fieldName"":""area"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""Area""}," &
        "{""fieldName"":""work_center"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""WorkCenter""}," &
        "{""fieldName"":""work_center_type"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""WorkCenterType""}," &
        "{""fieldName"":""work_unit"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""WorkUnit""}," &
        "{""fieldName"":""work_unit_type"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""WorkUnitType""}," &
        "{""fieldName"":""work_unit_id"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""WorkUnitID""}," &
        "{""fieldName"":""equipment_module"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""EquipmentModule""}," &
        "{""fieldName"":""equipment_module_id"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""EquipmentModuleID""}," &
        "{""fieldName"":""control_module"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""ControlModule""}," &
        "{""fieldName"":""control_module_id"",""snowflakeType"":""STRING"",""source"":""hierarchy"",""hierarchyLevel"":""ControlModuleID""}," &
        "{""fieldName"":""value_double"",""snowflakeType"":""DOUBLE"",""source"":""tag-property"",""tagProperty"":""Value""}," &
        "{""fieldName"":""value_string"",""snowflakeType"":""STRING"",""source"":""tag-property"",""tagProperty"":""Value"",""format"":""force-string""}," &
        "{""fieldName"":""value_boolean"",""snowflakeType"":""BOOLEAN"",""source"":""tag-property"",""tagProperty"":""Value""}," &
        "{""fieldName"":""data_type"",""snowflakeType"":""STRING"",""source"":""tag-property"",""tagProperty"":""DataType""}," &
        "{""fieldName"":""quality_good"",""snowflakeType"":""BOOLEAN"",""source"":""tag-property"",""tagProperty"":""Quality""}," &
        "{""fieldName"":""units"",""snowflakeType"":""STRING"",""source"":""tag-property"",""tagProperty"":""Custom"",""customPropertyName"":""Units""}," &
        "{""fieldName"":""source_protocol"",""snowflakeType"":""STRING"",""source"":""tag-property"",""tagProperty"":""Custom"",""customPropertyName"":""DataSource""}" &
        "]"

#End Region

#Region "Metadata column sources (PRD-03 §8.3)"

    ''' <summary>
    ''' These lower-case strings are what IsMetadataSource and MetadataColumnName compare against,
    ''' and they match the source values used in MetadataMapJson.
    ''' </summary>
    Friend Const SourcePipeId As String = "pipe-id"
    Friend Const SourceChannelId As String = "channel-id"
    Friend Const SourceStreamOffset As String = "stream-offset"

    ' Recommended column names for the three metadata sources.
    Friend Const MetadataMapJson As String =
        "[" &
        "{""fieldName"":""PIPE_ID"",""snowflakeType"":""STRING"",""source"":""pipe-id""}," &
        "{""fieldName"":""CHANNEL_ID"",""snowflakeType"":""STRING"",""source"":""channel-id""}," &
        "{""fieldName"":""STREAM_OFFSET"",""snowflakeType"":""BIGINT"",""source"":""stream-offset""}" &
        "]"

#End Region

    ''' <summary>
    ''' Display names for the presets; each one lower-cases to a value PresetByName accepts, e.g.
    ''' isa95Lite becomes isa95lite.
    ''' </summary>
    Friend Shared ReadOnly PresetNames As String() = {"default", "isa95Lite"}

    Private Sub New()
    End Sub

    ' Returns the preset mapping JSON for a preset name, or "" when unknown.
    Friend Shared Function PresetByName(ByVal Name As String) As String
        ' Nothing is treated as empty and matching ignores case and surrounding spaces, so "
        ' Default " returns DefaultMapJson while an unknown or empty name falls through to "".
        Select Case (If(Name, "")).Trim().ToLowerInvariant()
            Case "default"
                Return DefaultMapJson
            ' Three spellings select the same preset, so any of them can be stored as the preset
            ' name.
            Case "isa95lite", "isa-95-lite", "isa95_lite"
                Return Isa95LiteMapJson
            Case Else
                Return ""
        End Select
    End Function

#Region "Metadata column helpers (PRD-03 §8.3)"

    ' True when Source is one of the three table-level metadata sources.
    Friend Shared Function IsMetadataSource(ByVal Source As String) As Boolean
        ' Unlike MetadataColumnName, the input is trimmed and lower-cased here, so "PIPE-ID"
        ' counts as a metadata source.
        Select Case (If(Source, "")).Trim().ToLowerInvariant()
            Case SourcePipeId, SourceChannelId, SourceStreamOffset
                Return True
            Case Else
                Return False
        End Select
    End Function

    ' First column in the configured list whose source equals Source, or "".
    Friend Shared Function MetadataColumnName(ByVal Columns As JArray, ByVal Source As String) As String
        ' Source is compared without trimming or lower-casing, so callers must pass one of the
        ' lower-case Source constants; only each entry's own source value is normalised.
        If Columns Is Nothing Then Return ""
        For Each Tok As JToken In Columns
            Dim Obj As JObject = TryCast(Tok, JObject)
            If Obj Is Nothing Then Continue For
            Dim Src As String = (If(Obj.Value(Of String)("source"), "")).Trim().ToLowerInvariant()
            If Src = Source Then
                Dim FieldName As String = (If(Obj.Value(Of String)("fieldName"), "")).Trim()
                ' An entry with a matching source but a blank fieldName is skipped and the search
                ' continues, so a later named entry can still win; among several named matches the
                ' first is returned.
                If FieldName.Length > 0 Then Return FieldName
            End If
        Next

        Return ""
    End Function

#End Region

    ' Parses a stored mapping-JSON array; null on failure or when blank.
    Friend Shared Function ParseColumns(ByVal StoredJson As String) As JArray
        ' Blank text and any text that JArray.Parse rejects, including a JSON object rather than
        ' an array, both yield Nothing, so callers cannot tell the two cases apart.
        If String.IsNullOrWhiteSpace(StoredJson) Then Return Nothing
        Try
            Return JArray.Parse(StoredJson)
        Catch
            Return Nothing
        End Try
    End Function

    ' Maps Snowflake DESCRIBE TABLE type names to safe FENREVEL field types.
    Friend Shared Function FieldTypeForSnowflakeType(ByVal SnowflakeType As String) As String
        If String.IsNullOrWhiteSpace(SnowflakeType) Then Return "string"
        Dim Sf As String = SnowflakeType.Trim().ToUpperInvariant()
        Dim ParenIdx As Integer = Sf.IndexOf("("c)
        ' Parameters are dropped before matching: NUMBER(38,0) becomes NUMBER and maps to long.
        ' The test is > 0, so text that begins with ( is kept whole and ends as string.
        If ParenIdx > 0 Then Sf = Sf.Substring(0, ParenIdx).Trim()
        ' Anything not listed, such as TIMESTAMP_NTZ or VARCHAR, maps to string, which is also the
        ' result for blank input.
        Select Case Sf
            Case "BOOLEAN"
                Return "boolean"
            Case "FLOAT", "FLOAT4", "FLOAT8", "DOUBLE", "DOUBLE PRECISION", "REAL"
                Return "double"
            ' Scale is ignored, so NUMBER(10,2) also yields long.
            Case "NUMBER", "DECIMAL", "NUMERIC", "INT", "INTEGER", "BIGINT",
                 "SMALLINT", "TINYINT", "BYTEINT"
                Return "long"
            Case "ARRAY"
                Return "array"
            Case "VARIANT", "OBJECT"
                Return "union"
            Case Else
                Return "string"
        End Select
    End Function

    ' Resolves a Snowflake column type, preferring an explicit snowflakeType.
    Friend Shared Function SnowflakeTypeFor(ByVal Mapping As JObject) As String
        ' A null mapping yields STRING, the same fallback used for an unrecognised fieldType.
        If Mapping Is Nothing Then Return "STRING"
        Dim Sf As String = Mapping.Value(Of String)("snowflakeType")
        ' An explicit snowflakeType is returned as given, only trimmed and upper-cased, with no
        ' check against known Snowflake types.
        If Not String.IsNullOrWhiteSpace(Sf) Then Return Sf.Trim().ToUpperInvariant()
        ' Without snowflakeType, fieldType is mapped back roughly as the inverse of
        ' FieldTypeForSnowflakeType: long gives NUMBER, which maps back to long, while map gives
        ' VARIANT, which maps back to union rather than map.
        Select Case (If(Mapping.Value(Of String)("fieldType"), "")).Trim().ToLowerInvariant()
            Case "boolean"
                Return "BOOLEAN"
            Case "double", "float"
                Return "DOUBLE"
            Case "long", "int"
                Return "NUMBER"
            Case "union", "map", "array"
                Return "VARIANT"
            Case Else
                Return "STRING"
        End Select
    End Function

    ' Configured column names absent from Actual. Empty when Columns is null.
    Friend Shared Function ColumnsNotIn(ByVal Columns As JArray, ByVal Actual As List(Of String)) As List(Of String)
        Dim Missing As New List(Of String)
        If Columns Is Nothing Then Return Missing
        ' Matching ignores case, so a configured VALUE is found in an actual list holding value; a
        ' Nothing Actual list makes every configured name count as missing.
        Dim Have As New HashSet(Of String)(If(Actual, New List(Of String)()), StringComparer.OrdinalIgnoreCase)
        For Each Tok As JToken In Columns
            Dim Obj As JObject = TryCast(Tok, JObject)
            If Obj Is Nothing Then Continue For
            Dim FieldName As String = Obj.Value(Of String)("fieldName")
            If Not String.IsNullOrWhiteSpace(FieldName) Then
                FieldName = FieldName.Trim()
                ' Names are reported trimmed and in configuration order, and a name configured
                ' twice but absent is added twice. Entries with a blank fieldName are ignored.
                If Not Have.Contains(FieldName) Then Missing.Add(FieldName)
            End If
        Next

        Return Missing
    End Function

    ' Rewrites every mapping fieldType to a safe FENREVEL type in place.
    Friend Shared Function NormaliseFieldTypes(ByVal Columns As JArray) As JArray
        ' The array is changed in place and the same instance is returned, so anyone already
        ' holding it sees the new fieldType values.
        If Columns Is Nothing Then Return Nothing
        For Each Tok As JToken In Columns
            Dim Obj As JObject = TryCast(Tok, JObject)
            If Obj Is Nothing Then Continue For
            Dim Sf As String = Obj.Value(Of String)("snowflakeType")
            ' A snowflakeType always overrides any existing fieldType: {snowflakeType: DOUBLE,
            ' fieldType: string} ends with fieldType double.
            If Not String.IsNullOrWhiteSpace(Sf) Then
                Obj("fieldType") = FieldTypeForSnowflakeType(Sf)
                Continue For
            End If
            Dim Ft As String = Obj.Value(Of String)("fieldType")
            If String.IsNullOrWhiteSpace(Ft) Then
                Obj("fieldType") = "string"
            Else
                ' Recognised values are left untouched, keeping their original spelling and case,
                ' so float, int and map survive even though FieldTypeForSnowflakeType never
                ' produces them.
                Select Case Ft.Trim().ToLowerInvariant()
                    Case "string", "boolean", "double", "float", "long", "int",
                         "union", "map", "array", "bytes", "null"
                    Case Else
                        ' Any other value is read as a Snowflake type name: NUMBER(10,2) becomes
                        ' long, and an unlisted word such as text becomes string.
                        Obj("fieldType") = FieldTypeForSnowflakeType(Ft)
                End Select
            End If
        Next

        Return Columns
    End Function

End Class
