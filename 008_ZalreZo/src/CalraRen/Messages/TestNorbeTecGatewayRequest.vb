' Carries the host, port, API key and certificate flag for a gateway test as a JSON object whose
' keys may all be omitted on deserialization.
Option Strict On
Option Explicit On

Imports Newtonsoft.Json

Namespace CalraRen.Messages
   Public Class TestNorbeTecGatewayRequest
            <JsonProperty(PropertyName:="host", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public Host As String

            ''' <summary>
            ''' Port and the Boolean below are value types, so they are never null, the Ignore
            ''' setting does not drop them, and a missing key leaves 0 or False.
            ''' </summary>
            <JsonProperty(PropertyName:="port", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public Port As Integer

            <JsonProperty(PropertyName:="apiKey", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public ApiKey As String

            <JsonProperty(PropertyName:="acceptUntrustedCertificate", NullValueHandling:=NullValueHandling.Ignore, Required:=Required.Default)>
            Public AcceptUntrustedCertificate As Boolean
        End Class
End Namespace
