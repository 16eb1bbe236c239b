' Maps the custom object routes onto CustomObjectControllerCore, passing the session, the object
' name from the route and the optional networknode and ldc query values. The singular and plural
' path forms reach the same actions. A POST hands on the raw request body stream, and the nameless
' DELETE route calls DeleteCustomObjects for the given networknode and ldc.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc


Namespace CalraRen
    ''' <summary>
    ''' Controller that handles importing/exporting custom objects
    ''' </summary>
    Public Class CustomObjectController
        Inherits RESTControllerBase

#Region "GET"

        <Route("customobjects/{objname}"), Route("customobject/{objname}"), HttpGet()>
        Public Function GetCustomObject(objname As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Dim res As String = CustomObjectControllerCore.GetCustomObject(session, objname, networknode, ldc)
            ' Only Nothing means not found; an empty string is still sent back as a 200 plain-text
            ' body.
            If res Is Nothing Then
                Return New NotFoundResult
            End If
            Me.HttpContext.Response.ContentType = "text/plain"
            Return New ObjectResult(res)
        End Function

#End Region

#Region "POST"

        <Route("customobjects/{objname}"), Route("customobject/{objname}"), HttpPost()>
        Public Async Function SetCustomObject(objname As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As Task(Of IActionResult)
            ' The body stream is handed over unread, so the core call is what consumes it.
            Return New ObjectResult(CustomObjectControllerCore.SetCustomObject(session, Me.Request.Body, objname, networknode, ldc))
        End Function
#End Region

#Region "DELETE"

        <Route("customobjects/{objname}"), Route("customobject/{objname}"), HttpDelete()>
        Public Function DeleteCustomObject(objname As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            ' Whatever the core returns is wrapped as the response value without any check here.
            Return New ObjectResult(CustomObjectControllerCore.DeleteCustomObject(session, objname, networknode, ldc))
        End Function

        <Route("customobjects"), HttpDelete()>
        Public Function DeleteCustomObjects(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return New ObjectResult(CustomObjectControllerCore.DeleteCustomObjects(session, networknode, ldc))
        End Function
#End Region

    End Class
End Namespace
