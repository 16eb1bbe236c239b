' Handles creating, listing, fetching, updating and deleting tag groups, and also looks up valid
' ISA-95 levels. Every action delegates to TagGroupControllerCore with the caller's session and
' returns Core's IActionResult as is. The optional networknode and ldc query values are forwarded
' on every call. Any {name} route segment is passed through RouteValue, and Core receives that
' returned value rather than the raw segment.
Imports System.Web
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class TagGroupController
    Inherits RESTControllerBase

    ''' <summary>
    ''' The group definition comes only from the JSON body; this route carries no name segment.
    ''' </summary>
    <Route("taggroups")>
    <HttpPost>
    Public Function CreateTagGroup(<FromBody> taggroup As TagGroup,
                                <FromQuery> Optional networknode As String = Nothing,
                                <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        Return TagGroupControllerCore.CreateTagGroup(session, taggroup, networknode, ldc)
    End Function

    ''' <summary>
    ''' Unlike the other query values here, ref has no default. The trend and ext switches default
    ''' to False when omitted.
    ''' </summary>
    <Route("taggroups")>
    <HttpGet>
    Public Function GetTagGroups(<FromQuery> ref As String,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing,
                              <FromQuery> Optional trend As Boolean = False,
                              <FromQuery> Optional ext As Boolean = False) As IActionResult
        ' Forward to Core.
        Return TagGroupControllerCore.GetTagGroups(session, ref, networknode, ldc, trend, ext)
    End Function

    <Route("taggroups/{name}")>
    <HttpGet>
    Public Function GetTagGroup(<FromRoute> name As String,
                              <FromQuery> Optional networknode As String = Nothing,
                                 <FromQuery> Optional ldc As String = Nothing,
                                 <FromQuery> Optional ext As Boolean = False) As IActionResult
        ' Core is given the RouteValue result, so lookups use that value and not the raw route
        ' text.
        name = RouteValue(name)
        Return TagGroupControllerCore.GetTagGroup(session, name, networknode, ldc, ext)
    End Function


    <Route("taggroups/{name}")>
    <HttpPut>
    Public Function UpdateTagGroups(<FromRoute> name As String,
                               <FromBody> taggroup As TagGroup,
                                     <FromQuery> Optional networknode As String = Nothing,
                                     <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        name = RouteValue(name)
        ' The name comes from the route and the new definition from the body; both go to Core
        ' together.
        Return TagGroupControllerCore.UpdateTagGroups(session, name, taggroup, networknode, ldc)
    End Function


    ''' <summary>
    ''' Deleting needs a ref query value as well as the route name.
    ''' </summary>
    <Route("taggroups/{name}")>
    <HttpDelete>
    Public Function DeleteTagGroup(<FromRoute> name As String, <FromQuery> ref As String,
                                   <FromQuery> Optional networknode As String = Nothing,
                                   <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        name = RouteValue(name)
        Return TagGroupControllerCore.DeleteTagGroup(session, name, ref, networknode, ldc)
    End Function

    <Route("validisa95levels")>
    <HttpGet>
    Public Function GetValidIsa95Levels(<FromQuery> Optional path As String = "", <FromQuery> Optional isnew As Boolean = False,
                                <FromQuery> Optional networknode As String = Nothing,
                                <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        path = If(path, "")
        ' The coalescing line just above guarantees Core receives a string for path, never
        ' Nothing. For example, a bound Nothing path arrives as an empty string, which matches the
        ' declared default.
        Return TagGroupControllerCore.GetValidIsa95Levels(session, path, isnew, networknode, ldc)
    End Function

End Class
End Namespace
