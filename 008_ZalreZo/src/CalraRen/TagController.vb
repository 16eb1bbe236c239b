Imports System.Web
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class TagController
    Inherits RESTControllerBase

#Region "Endpoints - Legacy"
    ''' <summary>
    ''' Create a new tag.
    ''' When migrating to OAS 22.4, TagsController/CreateTags should be used.
    ''' </summary>
    <Route("tags")>
    <HttpPost>
    Public Function LegacyCreateTag(<FromBody> tag As Tag,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult

        ' Forward to Core.
        Return TagControllerCore.CreateTag(session, tag, networknode, ldc)
    End Function

    ''' <summary>
    ''' Update a tag.
    ''' When migrating to OAS 22.4, TagsController/UpdateTags should be used.
    ''' </summary>
    <Route("tags")>
    <HttpPut>
    Public Function LegacyUpdateTag(<FromBody> tag As Tag,
                                    <FromQuery> Optional networknode As String = Nothing,
                                    <FromQuery> Optional ldc As String = Nothing) As IActionResult

        ' Forward to Core.
        Return TagControllerCore.UpdateTag(session, tag, networknode, ldc)
    End Function

    ''' <summary>
    ''' Delete a tag.
    ''' When migrating to OAS 22.4, TagsController/DeleteTag should be used.
    ''' </summary>
    <Route("tags/{path}")>
    <HttpDelete>
    Public Function LegacyDeleteTag(path As String,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult

        ' Forward to Core.
        path = RouteValue(path)

        Return TagControllerCore.DeleteTag(session, path, networknode, ldc)
    End Function

    ''' <summary>
    ''' Perform a tag rename. Tag object references will not be modified. Their cached name in a memory
    ''' will be refreshed on a subsequent call to that tag by name that was made through the
    ''' TagControl object via GetTagDataByName.
    ''' </summary>
    <Route("tags/{path}/rename")>
    <HttpPost>
    Public Function RenameTag(path As String, <FromQuery> newName As String,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult

        ' Forward to Core.
        path = RouteValue(path)

        Return TagControllerCore.RenameTag(session, path, newName, networknode, ldc)
    End Function

    <Route("tags")>
    <HttpGet>
    Public Function LegacyGetTags(<FromQuery> Optional ref As String = "",
                                  <FromQuery> Optional path As String = Nothing,
                                  <FromQuery> Optional recurse As Boolean = False,
                                  <FromQuery> Optional params As Boolean = False,
                                  <FromQuery> Optional networknode As String = Nothing,
                                  <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        Return TagControllerCore.GetTags(session, ref, path, recurse, params, networknode, ldc)
    End Function
#End Region


End Class
End Namespace
