Imports Newtonsoft.Json

Namespace CalraRen.Messages

    ''' <summary>Generate (and optionally write to disk) a PKCS#8 RSA private key
    ''' + paste-into-ALTER USER SQL for Snowflake key-pair auth.</summary>
    Public Class SnowflakeKeyRequest
        ''' <summary>
        ''' Omitted or null fields keep their defaults, so the handler sees keySizeBits as 0 and the
        ''' strings as Nothing for anything left out.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public keySizeBits As Integer
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public passphrase As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public writeToPath As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public user As String
    End Class

    ''' <summary>
    ''' Every field starts with a value, so a partly filled result still serializes with empty
    ''' strings, false and 0 rather than nulls.
    ''' </summary>
    Public Class SnowflakeKeyResult
        Public ok As Boolean = False
        Public errorText As String = ""
        Public privateKeyPem As String = ""
        Public writtenToPath As String = ""
        Public publicKeyPem As String = ""
        Public fingerprint As String = ""
        Public alterUserStatement As String = ""
        Public encrypted As Boolean = False
        Public keySizeBits As Integer = 0
    End Class

    Public Class SnowflakeCheck
        Public name As String = ""
        Public state As String = ""   ' OK | WARN | FAIL
        Public detail As String = ""
    End Class

    Public Class SnowflakeCapabilities
        Public reachable As Boolean = False
        Public authenticated As Boolean = False
        Public userAgent As String = ""
        Public accountHost As String = ""
        Public ingestHost As String = ""
        ''' <summary>
        ''' Starts as an empty list, so a probe that adds no checks still returns [] instead of
        ''' null.
        ''' </summary>
        Public checks As List(Of SnowflakeCheck) = New List(Of SnowflakeCheck)
        Public summary As String = ""
    End Class

    ''' <summary>Generate (and optionally emit) a CREATE TABLE Snowflake DDL
    ''' derived from the same ColumnDefinition[] shipped in the Snowpipe body.</summary>
    Public Class SnowflakeDdlRequest
        ' JSON-array of ColumnDefinition objects (casing-insensitive — the VB
        ' client serializes them PascalCase, the schema-registry mode uses
        ' camelCase). The endpoint round-trips through Newtonsoft and accepts
        ' either case.
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public columnMap As String
        ''' <summary>
        ''' Same rule as columnMap: a missing or null value leaves the field Nothing.
        ''' </summary>
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public database As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public schemaName As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
        Public table As String
    End Class

End Namespace
