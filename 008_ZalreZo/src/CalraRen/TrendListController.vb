' Handles trend list create, update, retrieval and deletion through TrendListControllerCore.
' Create and update wrap Core's result in an ObjectResult without checking it. Get and delete turn
' a Nothing result from Core into 404 Not Found.
Imports System.Web
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class TrendListController
    Inherits RESTControllerBase

    <Route("trendlists")>
    <HttpPost>
    Public Function CreateTrendList(<FromBody> trendlist As TrendList) As IActionResult
        Return New ObjectResult(TrendListControllerCore.CreateTrendList(session, trendlist))
    End Function

    <Route("trendlists")>
    <HttpPut>
    Public Function UpdateTrendList(<FromBody> trendlist As TrendList) As IActionResult
        Return New ObjectResult(TrendListControllerCore.UpdateTrendList(session, trendlist))
    End Function

    <Route("trendlists/{id}")>
    <HttpGet>
    Public Function GetTrendList(ByVal id As String) As IActionResult
        ' Get returns TrendData, a different type from the TrendList that create and update
        ' accept.
        Dim trendResult As TrendData = TrendListControllerCore.GetTrendList(session, id)
        If trendResult Is Nothing Then
            Return New NotFoundResult
        Else
            Return New ObjectResult(trendResult)
        End If
    End Function

    <Route("trendlists/{id}")>
    <HttpDelete>
    Public Function DeleteTrendList(ByVal id As String) As IActionResult
        ' Only a Nothing Response is reported as 404; any other Response is returned as the body.
        Dim result As Messages.Response = TrendListControllerCore.DeleteTrendList(session, id)
        If result Is Nothing Then
            Return New NotFoundResult
        Else
            Return New ObjectResult(result)
        End If
    End Function

End Class
End Namespace
