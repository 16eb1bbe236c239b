' Serves the REST endpoints for data-route groups under the dataroute path: list and single
' create, update, delete and read, plus a route analysis action. Each action forwards its work. It
' passes the path name through RouteValue where the route has one, then calls
' DataRouteControllerCore with the session, the body and the networknode and ldc query values. The
' core's IActionResult is returned unchanged, and the controller keeps no state of its own.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Namespace CalraRen
Partial Public Class DataRouteController
    Inherits RESTControllerBase

    ' POST {domain}:{port}/OPCREST/v2/dataroute
    ' Create a new object of this type
    <Route("dataroute")> <HttpPost>
    Public Function CreateGroups(<FromBody> groups As List(Of DataRoute), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The list body and both node selectors reach the core as received, and the core's result
        ' is the whole response.
        Return DataRouteControllerCore.CreateGroups(session, groups, networknode, ldc)
    End Function

    ' POST {domain}:{port}/OPCREST/v2/dataroute/{name}
    ' Create a new object of this type
    <Route("dataroute/{name}")> <HttpPost>
    Public Function CreateGroup(name As String, <FromBody> group As DataRoute, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The name from the path goes through RouteValue before it reaches the core, as in each
        ' {name} route of this class.
        name = RouteValue(name)
        Return DataRouteControllerCore.CreateGroup(session, name, group, networknode, ldc)
    End Function

    ' PUT {domain}:{port}/OPCREST/v2/dataroute
    ' Update object properties
    <Route("dataroute")> <HttpPut>
    Public Function UpdateGroups(<FromBody> groups As List(Of DataRoute), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The update list is handled the same way as the create list, with only the core method
        ' differing.
        Return DataRouteControllerCore.UpdateGroups(session, groups, networknode, ldc)
    End Function

    ' PUT {domain}:{port}/OPCREST/v2/dataroute/{name}
    ' Update object properties
    <Route("dataroute/{name}")> <HttpPut>
    Public Function UpdateGroup(name As String, <FromBody> group As DataRoute, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return DataRouteControllerCore.UpdateGroup(session, name, group, networknode, ldc)
    End Function

    ' DELETE {domain}:{port}/OPCREST/v2/dataroute/{name}
    <Route("dataroute/{name}")> <HttpDelete>
    Public Function DeleteGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return DataRouteControllerCore.DeleteGroup(session, name, networknode, ldc)
    End Function

    ' GET {domain}:{port}/OPCREST/v2/dataroute/{name}
    <Route("dataroute/{name}")> <HttpGet>
    Public Function GetGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Reads give the core the username and encrypted password instead of the session. False
        ' with a name selects one group, while GetGroups passes True with an empty name to the
        ' same method.
        Return DataRouteControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
    End Function

    ' GET {domain}:{port}/OPCREST/v2/dataroute
    <Route("dataroute")> <HttpGet>
    Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return DataRouteControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
    End Function

    ' GET {domain}:{port}/OPCREST/v2/dataroute/{name}/analysis
    <Route("dataroute/{name}/analysis")> <HttpGet>
    Public Function RouteAnalysis(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Analysis is a GET with no body; only the name after RouteValue and the node selectors
        ' reach the core.
        Return DataRouteControllerCore.RouteAnalysis(session, name, networknode, ldc)
    End Function

End Class
End Namespace
