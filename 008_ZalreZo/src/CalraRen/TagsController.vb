' Handles tag create, update, delete and query endpoints. Writes go to TagsControllerCore, while
' single-tag delete goes to TagControllerCore. Plain name lists come from ConfigControllerCore,
' and property queries all funnel into TagsControllerCore.GetTagProperties with different flag and
' filter combinations. Route name segments pass through RouteValue before use. The deprecated
' tags/params endpoint rejects a missing session and requires three ValidUserID checks to pass
' before it queries.
Imports System.Web
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Namespace CalraRen
Public Class TagsController
    Inherits RESTControllerBase

#Region "Endpoints"
    <HttpPost>
    <Route("tag")>
    Public Function CreateTags(<FromBody> tags As List(Of Tags),
                               <FromQuery> Optional networknode As String = Nothing,
                               <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        Return TagsControllerCore.CreateTags(session, tags, networknode, ldc)
    End Function

    ''' <summary>
    ''' The tag name comes from the route, and the body carries its definition.
    ''' </summary>
    <HttpPost>
    <Route("tag/{name}")>
    Public Function CreateTag(name As String,
                               <FromBody> tag As Tags,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        name = RouteValue(name)
        Return TagsControllerCore.CreateTag(session, name, tag, networknode, ldc)
    End Function

    <HttpPut>
    <Route("tag")>
    Public Function UpdateTags(<FromBody> tags As List(Of Tags),
                               <FromQuery> Optional networknode As String = Nothing,
                               <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        Return TagsControllerCore.UpdateTags(session, tags, networknode, ldc)
    End Function

    <HttpPut>
    <Route("tag/{name}")>
    Public Function UpdateTag(name As String,
                               <FromBody> tag As Tags,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        name = RouteValue(name)
        Return TagsControllerCore.UpdateTag(session, name, tag, networknode, ldc)
    End Function

    <HttpDelete>
    <Route("tag/{name}")>
    Public Function DeleteTag(name As String,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        name = RouteValue(name)
        ' Deletion calls TagControllerCore rather than the TagsControllerCore used by the create
        ' and update actions.
        Return TagControllerCore.DeleteTag(session, name, networknode, ldc)
    End Function

    <HttpPost>
    <Route("gettags")>
    Public Function GetTags(<FromBody> tagsAndParams As GetTags,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult

        ' A missing body still produces a query. GetTagProperties gets Nothing for tags, groups
        ' and parameters, with empty ref and name and the same False/True flags as the body case.
        If tagsAndParams Is Nothing Then
            Return TagsControllerCore.GetTagProperties(session.Username, session.CryptPassword, "", "", False, True,
                                                       Nothing, Nothing, Nothing, networknode, ldc, False)
        Else
            ' Older REST Clients will request "Tag" and not "TagName" in the params.
            ' This is a mismatch with the rest of the interfaces, where 'Tag' is used for full path, so this is a special case kept for old usages.
            ' If the user request any parameters at all, always send Tag name. 
            If Not tagsAndParams.parameters Is Nothing AndAlso tagsAndParams.parameters.Count > 0 Then
                ' Tag is appended only when absent, so a request for [Value] becomes [Value, Tag].
                ' A Nothing or empty parameters list skips this block and is forwarded unchanged.
                If Not tagsAndParams.parameters.Contains("Tag") Then tagsAndParams.parameters.Add("Tag")
                ' Each entry, including an appended Tag, is replaced in place by its
                ' RESTNames_To_CSVNames value when that key exists. Unmapped entries pass through
                ' unchanged. The list from the request body itself is modified.
                For i As Integer = 0 To tagsAndParams.parameters.Count - 1
                    If RESTNames_To_CSVNames.ContainsKey(tagsAndParams.parameters(i)) Then
                        tagsAndParams.parameters(i) = CStr(RESTNames_To_CSVNames(tagsAndParams.parameters(i)))
                    End If
                Next
            End If
            Return TagsControllerCore.GetTagProperties(session.Username, session.CryptPassword, "", "", False, True,
                                                       tagsAndParams.tags, tagsAndParams.groups, tagsAndParams.parameters, networknode, ldc, False)
        End If
    End Function

    <HttpGet>
    <Route("tag/{name}")>
    Public Function GetTag(name As String,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult

        name = RouteValue(name)
        ' The route name fills the name slot, where the list queries pass an empty string. Ref is
        ' empty and both flags are False.
        Return TagsControllerCore.GetTagProperties(session.Username, session.CryptPassword, "", name,
                                                   False, False, Nothing, Nothing, Nothing, networknode, ldc, False)
    End Function

    ''' <summary>
    ''' The mode is chosen by the params and trend flags. If both are False, plain tag names are
    ''' returned. If trend is True, trend names are returned whatever params is. Otherwise full tag
    ''' properties are returned; for example params=True and trend=False reaches the last branch.
    ''' </summary>
    <HttpGet>
    <Route("tag")>
    Public Function GetTags(<FromQuery> Optional ref As String = "",
                            <FromQuery> Optional networknode As String = Nothing,
                            <FromQuery> Optional ldc As String = Nothing,
                            <FromQuery> Optional params As Boolean = True,
                            <FromQuery> Optional trend As Boolean = False) As IActionResult

        ' Forward to Core.
        If params = False AndAlso trend = False Then
            Try
                ' An ApplicationException from the lookup becomes 404. A Nothing array becomes an
                ' empty array rather than 404.
                Dim names As String() = ConfigControllerCore.GetTagNames(session, ref, networknode, ldc)
                If names Is Nothing Then names = {}
                Return New ObjectResult(names)
            Catch ex As ApplicationException
                Return New NotFoundResult
            End Try

        ElseIf trend = True Then
            Try
                ' This branch uses the same Nothing-to-empty and exception-to-404 handling, but
                ' for trend names.
                Dim names As String() = ConfigControllerCore.GetTrendNames(session, ref, networknode, ldc)
                If names Is Nothing Then names = {}
                Return New ObjectResult(names)
            Catch ex As ApplicationException
                Return New NotFoundResult
            End Try

        Else
            ' The CType requires Core to return an ObjectResult here; any other IActionResult type
            ' would make the cast throw.
            Dim result As Microsoft.AspNetCore.Mvc.ObjectResult = CType(TagsControllerCore.GetTagProperties(session.Username, session.CryptPassword, ref, "", True, False, Nothing, Nothing, Nothing, networknode, ldc, trend), ObjectResult)
            If params = False Then
                Dim tagList As List(Of Tags) = CType(result.Value, List(Of Tags))
                Dim names As New List(Of String)
                For Each tagItem As Tags In tagList
                    names.Add(tagItem.TagName)
                Next
                Return New ObjectResult(names)
            Else
                Return result
            End If
        End If

    End Function
#End Region

#Region "ConfigListener"
    <HttpGet>
    <Route("tag/{tagname}/params")>
    Public Function GetParamterNames(<FromRoute> tagname As String,
                                     <FromQuery> Optional networknode As String = Nothing,
                                     <FromQuery> Optional ldc As String = Nothing) As IActionResult
        tagname = RouteValue(tagname)
        ' No session is passed here. Both a Nothing and an empty array map to 404, whereas GetTags
        ' returns an empty array.
        Dim names As String() = ConfigControllerCore.GetParameterNames(tagname, networknode, ldc)
        If names Is Nothing OrElse names.Length = 0 Then
            Return New NotFoundResult
        Else
            Return New ObjectResult(names)
        End If
    End Function
#End Region


#Region "Deprecated"


    <HttpGet>
    <Route("tags/params")>
    Public Function GetTagParams(<FromQuery> path As String,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        If session Is Nothing Then Return New UnauthorizedResult

        Dim message As String = ""
        ' All three permission names must validate for the same user, and the first failure
        ' returns 401 immediately. Message is passed to each check but is never returned to the
        ' client.
        If Not OASUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagGroupNames", message, False) Then
            Return New UnauthorizedResult
        End If
        If Not OASUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagNames", message, False) Then
            Return New UnauthorizedResult
        End If
        If Not OASUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagParameter", message, False) Then
            Return New UnauthorizedResult
        End If
        Dim names As String() = TagControllerCore.GetTagParams(session, path, networknode, ldc)
        ' As in GetParamterNames, no names at all is treated as not found.
        If names Is Nothing OrElse names.Length = 0 Then
            Return New NotFoundResult
        Else
            Return New ObjectResult(names)
        End If
    End Function
#End Region


End Class
End Namespace
