' Json.NET shape for an OPC item, with all members optional. Because value is typed Object,
' Json.NET fills it with whatever the JSON holds: a Long, Double, String or Boolean for a
' primitive, or a JObject or JArray for nested data.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class OPCItem
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public datatype As Integer
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public scanrate As Integer
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public description As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public units As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public value As Object
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public enumeration As String
    End Class
End Namespace
