' Exposes REST endpoints for alarm notification groups, CSV import and export of groups and their
' endpoints, and a test send. Each endpoint is a thin adapter over
' AlarmNotificationControllerCore. Every action except the test forwards the session and the
' optional networknode and ldc query values unchanged, and none validates input. Actions with a
' {name} segment first pass it through RouteValue before the core call. The CSV actions also hand
' over LDCCred from the base controller. Request bodies are either model-bound groups or, for CSV
' import, the raw request stream.
Imports System.Collections.Generic
Imports System.Web
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class AlarmNotificationController
    Inherits RESTControllerBase

    ''' <summary>
    ''' Bulk create takes a list body, while the {name} variant below takes a single group; both
    ''' return whatever result the core builds.
    ''' </summary>
    <HttpPost()> <Route("alarmnotification")>
    Public Function CreateGroups(<FromBody> groups As List(Of AlarmNotification), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return AlarmNotificationControllerCore.CreateGroups(session, groups, networknode, ldc)
    End Function
    <HttpPost()> <Route("alarmnotification/{name}")>
    Public Function CreateGroup(name As String, <FromBody> group As AlarmNotification, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The bound route value is replaced by RouteValue's result before use, so the core sees
        ' that form of the name rather than the raw segment; every {name} action repeats this
        ' step.
        name = RouteValue(name)
        Return AlarmNotificationControllerCore.CreateGroup(session, name, group, networknode, ldc)
    End Function
    <HttpPut()> <Route("alarmnotification")>
    Public Function UpdateGroups(<FromBody> groups As List(Of AlarmNotification), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return AlarmNotificationControllerCore.UpdateGroups(session, groups, networknode, ldc)
    End Function
    <HttpPut()> <Route("alarmnotification/{name}")>
    Public Function UpdateGroup(name As String, <FromBody> group As AlarmNotification, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return AlarmNotificationControllerCore.UpdateGroup(session, name, group, networknode, ldc)
    End Function
    <HttpDelete()> <Route("alarmnotification/{name}")>
    Public Function DeleteGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return AlarmNotificationControllerCore.DeleteGroup(session, name, networknode, ldc)
    End Function
    <HttpGet()> <Route("alarmnotification/{name}")>
    Public Function GetGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Unlike the write actions, reads hand the core the username and CryptPassword instead of
        ' the session object, with the flag False and the route name to address one group.
        Return AlarmNotificationControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
    End Function
    <HttpGet()> <Route("alarmnotification")>
    Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' This is the same core call as GetGroup, but with the flag True and an empty name, so
        ' listing and single lookup share one code path.
        Return AlarmNotificationControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
    End Function

    <HttpGet()> <Route("csvalarmnotification")>
    Public Function ExportCSVAlarmNotification(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' A null, empty or whitespace-only export yields an empty result with no body; otherwise
        ' the string is returned after the response content type is set to text/plain.
        Dim data As String = AlarmNotificationControllerCore.ExportCSVAlarmNotification(session, networknode, ldc, LDCCred)
        If Not String.IsNullOrWhiteSpace(data) Then
            Me.HttpContext.Response.ContentType = "text/plain"
            Return New ObjectResult(data)
        End If
        Return New EmptyResult()
    End Function

    <HttpPost()> <Route("csvalarmnotification")>
    Public Function ImportCSVAlarmNotification(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The body is not model-bound here: the raw request stream goes to the core, which does
        ' the CSV parsing and builds the result.
        Return AlarmNotificationControllerCore.ImportCSVAlarmNotification(session, Me.Request.Body, networknode, ldc, LDCCred)
    End Function

    <HttpGet()> <Route("csvalarmnotificationendpoints")>
    Public Function ExportCSVAlarmNotificationEndpoints(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Dim data As String = AlarmNotificationControllerCore.ExportCSVAlarmNotificationEndpoints(session, networknode, ldc, LDCCred)
        If Not String.IsNullOrWhiteSpace(data) Then
            Me.HttpContext.Response.ContentType = "text/plain"
            Return New ObjectResult(data)
        End If
        Return New EmptyResult()
    End Function

    <HttpPost()> <Route("csvalarmnotificationendpoints")>
    Public Function ImportCSVAlarmNotificationEndpoints(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' This mirrors the group import, reading the endpoints CSV straight from the request body
        ' stream.
        Return AlarmNotificationControllerCore.ImportCSVAlarmNotificationEndpoints(session, Me.Request.Body, networknode, ldc, LDCCred)
    End Function

    ''' <summary>
    ''' This action takes no networknode or ldc, so the core gets only the session, the group name
    ''' and the kind.
    ''' </summary>
    <HttpPost()> <Route("alarmnotification/{name}/test/{kind}")>
    Public Function TestNotification(name As String, kind As String) As IActionResult
        name = RouteValue(name)
        Return AlarmNotificationControllerCore.TestNotification(session, name, kind)
    End Function

End Class
End Namespace
