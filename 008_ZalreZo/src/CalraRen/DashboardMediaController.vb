' Handles dashboard media over HTTP: a JSON media update, a listing for a query path, streaming of
' single files and raw uploads, each delegated to DashboardControllerCore with the session. Only
' the update checks the session and dashboard access here; the other actions pass the session on
' without a check.
Imports System.IO
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports Newtonsoft.Json.Linq

Namespace CalraRen
    ''' <summary>
    ''' Dashboard media controller that handles the upload of dashboard media files
    ''' </summary>
    Public Class DashboardMediaController
        Inherits RESTControllerBase

#Region "Members"
        ''' <summary>
        ''' File sync object to guard against async file access
        ''' </summary>
        Private Shared fileSync As Object = New Object()
#End Region

#Region "POST"
        ''' <summary>
        ''' Updates the media library
        ''' </summary>
        ''' <returns></returns>
        <HttpPost("dash/media")>
        Public Function UpdateDashMedia() As IActionResult
            ' Access is checked before the body is read, so a refused caller gets 401 without its
            ' body being consumed.
            If session Is Nothing OrElse Not UIEngine.ConfigSecurity.HasDashAccess(session) Then Return New UnauthorizedResult
            Dim strmRdr As New StreamReader(Me.Request.Body)
            Dim body As String = strmRdr.ReadToEnd()
            strmRdr.Close()
            Return DashboardControllerCore.UpdateMedia(session, JToken.Parse(body))
        End Function

        <HttpGet("dash/media")>
        Public Function GetMedia(<FromQuery()> path As String) As IActionResult
            Return New ObjectResult(DashboardControllerCore.GetMedia(session, path))
        End Function

        <HttpGet("dash/media/{*path}")>
        Public Function GetMediaFile(path As String) As IActionResult
            Dim resp As HttpResponse = Me.HttpContext.Response
            Dim mime As String = ""
            Dim stream As Stream = DashboardControllerCore.GetMediaFile(session, path, mime, False)
            If stream IsNot Nothing Then
                resp.StatusCode = 200
                resp.ContentType = mime
                ' Clients may cache a served file for one hour (3600 seconds); a Nothing stream
                ' gives 404 instead.
                resp.Headers.Add("Cache-Control", "max-age=3600")
                Return New FileStreamResult(stream, mime)
            End If
            Return New NotFoundResult()
        End Function

        <HttpPost("dash/upload")>
        Public Function UploadFile() As IActionResult
            Return New ObjectResult(DashboardControllerCore.UploadMedia(session, Me.Request.Body))
        End Function
#End Region

    End Class
End Namespace
