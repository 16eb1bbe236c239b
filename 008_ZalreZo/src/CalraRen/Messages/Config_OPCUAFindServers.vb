' Json.NET result shape for an OPC UA server lookup: Success must be present when read, while
' ErrorMessage and the OPCUAServers string array are optional and omitted when Nothing.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class Config_OPCUAFindServers
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always, propertyname:="Success")> Public Success As Boolean
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="ErrorMessage")> Public ErrorMessage As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="OPCUAServers")> Public OPCUAServers() As String
    End Class
End Namespace
