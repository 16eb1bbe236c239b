' Handles tag list creation, update, retrieval, deletion and a set operation through
' TagListControllerCore. Update, get and delete treat a Nothing result from Core as 404 Not Found
' and wrap anything else in an ObjectResult. Create and set wrap whatever Core returns directly,
' with no Nothing check.
Imports System.Web
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class TagListController
    Inherits RESTControllerBase

    <Route("taglists")>
    <HttpPost>
    Public Function CreateTagList(<FromBody> taglist As Messages.TagList) As IActionResult
        ' The result is wrapped without a Nothing check, unlike the update, get and delete
        ' actions.
        Return New ObjectResult(TagListControllerCore.CreateTagList(session, taglist))
    End Function

    <Route("taglists")>
    <HttpPut>
    Public Function UpdateTagList(<FromBody> taglist As Messages.TagList) As IActionResult
        Dim result As Messages.Response = TagListControllerCore.UpdateTagList(session, taglist)
        ' A Nothing Response from Core is the only case reported as 404.
        If result Is Nothing Then
            Return New NotFoundResult
        Else
            Return New ObjectResult(result)
        End If
    End Function

    ''' <summary>
    ''' The id has no binding attribute, so it is matched from the {id} route segment. The newonly
    ''' and skipinit switches default to False and go to Core unchanged.
    ''' </summary>
    <Route("taglists/{id}")>
    <HttpGet>
    Public Function GetTagList(ByVal id As String, <FromQuery> Optional newonly As Boolean = False, <FromQuery> Optional skipinit As Boolean = False) As IActionResult
        Dim tagListResult As Messages.TagList = TagListControllerCore.GetTagList(session, id, newonly, skipinit)
        If tagListResult Is Nothing Then
            Return New NotFoundResult
        Else
            Return New ObjectResult(tagListResult)
        End If
    End Function

    <Route("taglists/{id}")>
    <HttpDelete>
    Public Function DeleteTagList(ByVal id As String) As IActionResult
        Dim result As Messages.Response = TagListControllerCore.DeleteTagList(session, id)
        If result Is Nothing Then
            Return New NotFoundResult
        Else
            Return New ObjectResult(result)
        End If
    End Function

    <Route("taglists/set")>
    <HttpPost>
    Public Function SetTagList(<FromBody> taglist As Messages.TagList) As IActionResult
        ' Shares the request shape of CreateTagList but calls Core's SetTagList instead.
        Return New ObjectResult(TagListControllerCore.SetTagList(session, taglist))
    End Function

End Class
End Namespace
