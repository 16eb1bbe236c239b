' Exposes GET and PUT on the options route and forwards the session, the target network node and
' the LDC to OptionsControllerCore. No options data is processed here.
Imports System.Linq.Expressions
Imports Google.Protobuf
Imports Google.Protobuf.Reflection
Imports Microsoft.AspNetCore.Mvc
Imports Newtonsoft.Json

Namespace CalraRen
Public Class OptionsController
    Inherits RESTControllerBase

    '--Set new options
    <HttpPut()>
    <Route("options")>
    Public Function UpdateOptions(<FromBody> options As Messages.Options, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Request.IsHttps is passed so the core update knows whether this call arrived over HTTPS.
        Return OptionsControllerCore.UpdateOptions(session, options, networknode, ldc, Request.IsHttps)
    End Function

    '--Get options
    <HttpGet()>
    <Route("options")>
    Public Function GetOptions(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return OptionsControllerCore.GetOptions(False, session, networknode, ldc)
    End Function
End Class
End Namespace
