' Manages alarm logging groups over HTTP. It creates, updates and deletes one or many groups,
' reads their properties, tests the connection, verifies the table, reads recent rows, and exports
' or imports the whole set as CSV. Every action accepts optional networknode and ldc query values
' and forwards them untouched to AlarmLogControllerCore, together with the session or its
' credentials. The core's result is returned directly, except for CSV export, which is wrapped
' here. Route names go through RouteValue before use.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Imports ZalreZo.Modules

Namespace CalraRen
    Public Class AlarmLogController
        Inherits RESTControllerBase

        ''' <summary>
        ''' The bulk routes take a list of AlarmLog without a name. The {name} routes take one
        ''' AlarmLog plus the route name, and the same split is repeated for PUT.
        ''' </summary>
        <HttpPost, Route("alarmlog")>
        Public Function CreateGroups(<FromBody> groups As List(Of AlarmLog),
                                     <FromQuery> Optional networknode As String = Nothing,
                                     <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return AlarmLogControllerCore.CreateGroups(session, groups, networknode, ldc)
        End Function

        <HttpPost, Route("alarmlog/{name}")>
        Public Function CreateGroup(name As String, <FromBody> group As AlarmLog,
                                    <FromQuery> Optional networknode As String = Nothing,
                                    <FromQuery> Optional ldc As String = Nothing) As IActionResult
            name = RouteValue(name)
            Return AlarmLogControllerCore.CreateGroup(session, name, group, networknode, ldc)
        End Function

        <HttpPut, Route("alarmlog")>
        Public Function UpdateGroups(<FromBody> groups As List(Of AlarmLog),
                                      <FromQuery> Optional networknode As String = Nothing,
                                     <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return AlarmLogControllerCore.UpdateGroups(session, groups, networknode, ldc)
        End Function

        <HttpPut, Route("alarmlog/{name}")>
        Public Function UpdateGroup(name As String, <FromBody> group As AlarmLog,
                                    <FromQuery> Optional networknode As String = Nothing,
                                    <FromQuery> Optional ldc As String = Nothing) As IActionResult
            name = RouteValue(name)
            Return AlarmLogControllerCore.UpdateGroup(session, name, group, networknode, ldc)
        End Function

        <HttpDelete, Route("alarmlog/{name}")>
        Public Function DeleteGroup(name As String,
                                    <FromQuery> Optional networknode As String = Nothing,
                                    <FromQuery> Optional ldc As String = Nothing) As IActionResult
            name = RouteValue(name)
            Return AlarmLogControllerCore.DeleteGroup(session, name, networknode, ldc)
        End Function
        <HttpGet, Route("alarmlog/{name}")>
        Public Function GetGroup(name As String,
                                 <FromQuery> Optional networknode As String = Nothing,
                                 <FromQuery> Optional ldc As String = Nothing) As IActionResult
            name = RouteValue(name)
            ' GetGroupProperties takes the raw username and encrypted password instead of the
            ' session. False with a name asks for one group, while GetGroups uses True with an
            ' empty name to ask for all of them.
            Return AlarmLogControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
        End Function

        <HttpPost, Route("alarmlog/{name}/testconnection")>
        Public Function TestConnection(name As String,
                                       <FromQuery> Optional networknode As String = Nothing,
                                       <FromQuery> Optional ldc As String = Nothing) As IActionResult
            name = RouteValue(name)
            Return AlarmLogControllerCore.TestConnection(session, name, networknode, ldc)
        End Function

        <HttpPost, Route("alarmlog/{name}/verifytable")>
        Public Function VerifyTable(name As String,
                                    <FromQuery> Optional networknode As String = Nothing,
                                    <FromQuery> Optional ldc As String = Nothing) As IActionResult
            name = RouteValue(name)
            Return AlarmLogControllerCore.VerifyTable(session, name, networknode, ldc)
        End Function

        <HttpGet, Route("alarmlog/{name}/data")>
        Public Function RecentRows(name As String,
                                   <FromQuery> Optional limit As Integer = 25,
                                   <FromQuery> Optional networknode As String = Nothing,
                                   <FromQuery> Optional ldc As String = Nothing) As IActionResult
            name = RouteValue(name)
            ' When the query omits limit, 25 rows are requested.
            Return AlarmLogControllerCore.RecentRows(session, name, limit, networknode, ldc)
        End Function

        <HttpGet, Route("alarmlog")>
        Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing,
                                  <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return AlarmLogControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
        End Function

        ''Rest Calls ------------------------------------------

        <HttpGet, Route("csvalarmlog")>
        Public Function ExportCSVAlarmLog(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            ' LDCCred() supplies the extra credential argument that both CSV directions pass to
            ' the core.
            Dim csv As String = AlarmLogControllerCore.ExportCSVAlarmLog(session, networknode, ldc, LDCCred())
            ' Null, empty or whitespace-only output yields an EmptyResult, a response with no
            ' body, instead of a text/plain document.
            If Not String.IsNullOrWhiteSpace(csv) Then
                Me.HttpContext.Response.ContentType = "text/plain"
                Return New ObjectResult(csv)
            Else
                Return New EmptyResult
            End If
        End Function

        <HttpPost, Route("csvalarmlog")>
        Public Function ImportCSVAlarmLog(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            ' The CSV is not model-bound. The raw request body stream is handed to the core, so
            ' the client sends the file content itself as the POST body.
            Return AlarmLogControllerCore.ImportCSVAlarmLog(session, Me.Request.Body, networknode, ldc, LDCCred())
        End Function

    End Class

End Namespace
