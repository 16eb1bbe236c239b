' Exposes CSV export, header lookup and import for drivers over HTTP, each scoped by the optional
' networknode and ldc query values and passed straight to ConfigCSVDriversControllerCore. Export
' and import also pass on the request session and LDCCred(); the header lookup uses neither.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
    Public Class ConfigCSVDriversController
        Inherits RESTControllerBase

        <Route("csvdrivers"), HttpGet()>
        Public Function ExportCSVDrivers(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Dim ret As String = ConfigCSVDriversControllerCore.ExportCSVDrivers(session, networknode, ldc, LDCCred())
            ' A null, empty or whitespace-only export gives an empty response rather than an empty
            ' plain-text body.
            If Not String.IsNullOrWhiteSpace(ret) Then
                Me.HttpContext.Response.ContentType = "text/plain"
                Return New ObjectResult(ret)
            End If
            Return New EmptyResult
        End Function

        <Route("csvdrivers/header"), HttpGet()>
        Public Function GetCSVDriverHeader(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Dim res As String = ConfigCSVDriversControllerCore.GetCSVDriverHeader(networknode, ldc)
            If String.IsNullOrWhiteSpace(res) Then Return New EmptyResult
            ' The header arrives as one comma-separated string and goes back as an array, so
            ' "Name,Address" becomes ["Name","Address"].
            Return New ObjectResult(res.Split(","c))
        End Function

        <Route("csvdrivers"), HttpPost()>
        Public Async Function ImportCSVDrivers(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As Task(Of IActionResult)
            Return ConfigCSVDriversControllerCore.ImportCSVDrivers(session, Me.Request.Body, networknode, ldc, LDCCred)
        End Function

    End Class
End Namespace
