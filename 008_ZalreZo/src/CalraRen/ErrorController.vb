' Turns status-code re-executions into an empty JSON response carrying the same code, and writes
' REST and UI engine errors to the system log. HandleError must set the response status first,
' because LogRESTError reads the status back from the response to build its message.
Imports System.Diagnostics
Imports Microsoft.AspNetCore.Diagnostics
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Features
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen

Namespace CalraRen
<ApiController()> <Route("error")>
Public Class ErrorController
    Inherits Controller

    <Route("{code}")>
    Public Function HandleError(ByVal code As Integer) As IActionResult
        Dim jsonRes As New ContentResult
        Me.HttpContext.Response.StatusCode = code


        ' The message starts empty, so the logged text for a re-executed error holds only the code
        ' and the path.
        Dim errString As String = ""


        LogRESTError(errString, Me.HttpContext)


        jsonRes.ContentType = "application/json"
        jsonRes.StatusCode = code
        jsonRes.Content = ""
        Return jsonRes
    End Function

    Public Shared Sub LogRESTError(ByVal errString As String, ByVal ctx As HttpContext)
        Dim feature As IStatusCodeReExecuteFeature = ctx.Features.Get(Of IStatusCodeReExecuteFeature)()
        ' Under status-code re-execution the request path is the error route, so the original path
        ' is taken from the feature when it is present.
        Dim path As String = If(feature IsNot Nothing AndAlso feature.OriginalPath IsNot Nothing, feature.OriginalPath, ctx.Request.Path.ToString)

        Dim errorCode As Integer = ctx.Response.StatusCode

        ' 404s are not logged here, while LogUIEngineError logs every code. Example text: "Timeout
        ' : (500) /x".
        If errorCode <> 404 Then
            errString = String.Format("{0} : ({1}) {2}", errString, errorCode, path)
            OASLogs.LogSystemErrorWithStack(0, True, "Service", "REST API", "Error", 1, errString, False, False, "", New StackFrame(0, True))
        End If
    End Sub

    Public Shared Sub LogUIEngineError(ByVal errString As String, ByVal ctx As HttpContext)
        Dim feature As IStatusCodeReExecuteFeature = ctx.Features.Get(Of IStatusCodeReExecuteFeature)()
        Dim path As String = If(feature IsNot Nothing AndAlso feature.OriginalPath IsNot Nothing, feature.OriginalPath, ctx.Request.Path.ToString)

        Dim errorCode As Integer = ctx.Response.StatusCode

        errString = String.Format("{0} : ({1}) {2}", errString, errorCode, path)
        OASLogs.LogSystemErrorWithStack(0, True, "Service", "UIEngine", "Error", 1, errString, False, False, "", New StackFrame(0, True))
    End Sub


    Public Shared Sub LogRESTError(ByVal exp As Exception, ByVal ctx As HttpContext)
        LogRESTError(exp.Message, ctx)
    End Sub
End Class
End Namespace
