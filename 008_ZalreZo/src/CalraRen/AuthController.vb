' Handles login, logoff and token validation by delegating to AuthControllerCore; login adds an
' access gate for the UI engine app id before it delegates.
Imports System.Net
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports FENREVELSecurity
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class AuthController
    Inherits RESTControllerBase

    <HttpPost("authenticate")>
    Function Authenticate(<FromBody> credential As Credential) As IActionResult
        If credential Is Nothing Then Return New UnauthorizedResult()
        Dim resp As Response
        ' For the UI engine app only, the user must map to a group, that group must have a
        ' security object, and DashboardAccess must be enabled; any miss returns 401 before the
        ' core is called.
        If appId = RESTConstants.UIENGINEID Then
            Dim groupName As String = Securities.GetGroupFromUser(credential.username)
            If String.IsNullOrEmpty(groupName) Then Return New UnauthorizedResult()
            Dim sec As ClassSecurity = Securities.GetSecurity(groupName)
            If sec Is Nothing Then Return New UnauthorizedResult()
            Dim message As String = ""
            If Not sec.CheckIfEnabled("DashboardAccess", message) Then Return New UnauthorizedResult()
        End If
        ' The last argument tells the core whether the caller's appId is the web config id.
        resp = AuthControllerCore.Authenticate(session, credential, appId = RESTConstants.WEBCONFIGID)
        ' The response body is always returned; the status is 200 only when resp.status is "OK"
        ' and 401 otherwise.
        Return New ObjectResult(resp) With {.StatusCode = CInt(IIf(resp.status = "OK", HttpStatusCode.OK, HttpStatusCode.Unauthorized))}
    End Function

    <HttpPost("logoff")>
    Function LogOff() As IActionResult
        ' Logoff answers 200 whatever the core reports.
        Dim resp As Response = AuthControllerCore.LogOff(GetSession(Me))
        Return New ObjectResult(resp) With {.StatusCode = 200}
    End Function

    <HttpGet("validatetoken")>
    Function ValidateToken() As IActionResult
        Dim sessionId As String = Me.HttpContext.Request.Headers("clientid")
        Dim resp As Response = AuthControllerCore.ValidateToken(Me.HttpContext.Request.Headers("token"))
        Return New ObjectResult(resp)
    End Function

End Class
End Namespace
