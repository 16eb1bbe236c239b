' Carries a URL, with an optional username and API key, for a schema registry test as a JSON
' object.
Option Strict On
Option Explicit On

Imports Newtonsoft.Json

Namespace CalraRen.Messages
   Public Class TestSchemaRegistryRequest
            ''' <summary>
            ''' Required.Always rejects input that lacks a non-null "url"; the other two keys may be
            ''' omitted.
            ''' </summary>
            <JsonProperty(PropertyName:="url", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always)>
            Public Url As String
            <JsonProperty(PropertyName:="username", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public Username As String
            <JsonProperty(PropertyName:="apiKey", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public ApiKey As String
        End Class
End Namespace
