' Json.NET shape pairing a name with a displayname, both optional and dropped from output when
' Nothing.
Imports Newtonsoft.Json

Namespace CalraRen.Messages
    Public Class OPCBranch
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public name As String
        <JsonProperty(NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)> Public displayname As String
    End Class
End Namespace
