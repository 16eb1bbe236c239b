' Json.NET result shape for an OPC UA endpoint lookup: Success must be present when read, while
' ErrorMessage and the EndPoints string array are optional and omitted when Nothing.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class Config_OPCUAGetEndPoints
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always, propertyname:="Success")> Public Success As Boolean
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="ErrorMessage")> Public ErrorMessage As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="EndPoints")> Public EndPoints() As String
    End Class
End Namespace
