' Json.NET result shape listing connected nodes: Success must be present when read, while
' ErrorMessage and the Nodes string array are optional and omitted when Nothing.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class Config_RemoteSCADAHostingNodesConnected
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Always, propertyname:="Success")> Public Success As Boolean
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="ErrorMessage")> Public ErrorMessage As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default, propertyname:="Nodes")> Public Nodes() As String
    End Class
End Namespace
