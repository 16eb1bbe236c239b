' Json.NET shape holding one optional name.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class OPCServer
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public name As String
    End Class
End Namespace
