' Json.NET message holding Snowflake connection settings. It has an account identifier with
' optional account and ingest host overrides, an authType, a user, several credential fields
' (private key as PEM text or file path, key passphrase, programmatic access token) and the target
' database, schemaName and table. Every member is an optional String, so only the ones set are
' written and an absent property reads as Nothing. Nothing in the class ties particular credential
' fields to a given authType.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class SnowflakeProbe
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public accountIdentifier As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public accountHostOverride As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public ingestHostOverride As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public authType As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public user As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public privateKeyPem As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public privateKeyPath As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public privateKeyPassphrase As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public programmaticAccessToken As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public database As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public schemaName As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public table As String
    End Class
End Namespace
