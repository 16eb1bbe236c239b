' Exposes HTTP endpoints for UDP broadcast settings, UDP receive settings and user records. Each
' action forwards straight to a matching shared method on a ControllerCore class, which does the
' work and builds the response. Each action hands over the controller's session, except the user
' reads, which pass only its Username and CryptPassword. The optional networknode and ldc query
' values are passed through untouched and arrive as Nothing when the caller omits them. The CSV
' routes pair a GET that exports text with a POST that imports from the raw request body.
Imports Microsoft.AspNetCore.Hosting.Server
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.HttpResults
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.Primitives
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports BrateRa
Imports OAS.RestServices.Extensions.Swashbuckle
Imports OAS.RestServices.Mvc.Core

Imports ZalreZo.CalraRen.Messages
Imports Swashbuckle.AspNetCore

Imports ToolboxVB.classVB
Imports ToolboxVB.libVB
Imports ToolboxVB.modVB


Imports WIS.Data

Namespace CalraRen

    ''' <summary>
    ''' The udpbroadcast route serves both PUT for updates and GET for reads, while CSV export and
    ''' import share the separate csvudpbroadcast route.
    ''' </summary>
    Public Class UDPBroadcastController
        Inherits RESTControllerBase

        <HttpPut>
        <Route("udpbroadcast")>
        Public Function UpdateUDPBroadcast(<FromBody()> udpbroadcast As Messages.UDPBroadcast, <FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            ' The JSON body is bound to Messages.UDPBroadcast before this call, and the controller
            ' does no checks of its own.
            Return UDPBroadcastControllerCore.UpdateUDPBroadcast(session, udpbroadcast, networknode, ldc)

        End Function

        <HttpGet>
        <Route("udpbroadcast")>
        Public Function GetUDPBroadcast(<FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            Return UDPBroadcastControllerCore.GetUDPBroadcast(False, session, networknode, ldc)

        End Function

        <HttpGet>
        <Route("csvudpbroadcast")>
        Public Function ExportCSVUDPBroadcast() As IActionResult

            Dim res As String = UDPBroadcastControllerCore.ExportCSVUDPBroadcast(session)

            ' IsNullOrWhiteSpace treats Nothing, empty and blank output alike, so any of them
            ' produces an empty result instead of a text body.
            If Not String.IsNullOrWhiteSpace(res) Then
                ' The content type is set on the response before the string is wrapped, so the CSV
                ' comes back as plain text.
                Me.HttpContext.Response.ContentType = "text/plain"
                Return New ObjectResult(res)
            Else
                Return New EmptyResult()
            End If

        End Function

        <HttpPost>
        <Route("csvudpbroadcast")>
        Public Function ImportCSVUDPBroadcast() As IActionResult
            ' The request body stream is handed over unread, with no model binding, so the core
            ' method must read and parse whatever the client sent.
            Return UDPBroadcastControllerCore.ImportCSVUDPBroadcast(session, Me.Request.Body)
        End Function

    End Class

    ''' <summary>
    ''' Mirrors UDPBroadcastController action for action, swapping in the UDPReceive message type
    ''' and the udpreceive routes.
    ''' </summary>
    Public Class UDPReceiveController
        Inherits RESTControllerBase

        <HttpPut>
        <Route("udpreceive")>
        Public Function UpdateUDPReceive(<FromBody()> udpreceive As Messages.UDPReceive, <FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            Return UDPReceiveControllerCore.UpdateUDPReceive(session, udpreceive, networknode, ldc)

        End Function

        <HttpGet>
        <Route("udpreceive")>
        Public Function GetUDPReceive(<FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            Return UDPReceiveControllerCore.GetUDPReceive(False, session, networknode, ldc)

        End Function

        <HttpGet>
        <Route("csvudpreceive")>
        Public Function ExportCSVUDPReceive() As IActionResult

            Dim res As String = UDPReceiveControllerCore.ExportCSVUDPReceive(session)

            ' As with the broadcast export, a blank or missing export string gives an empty result
            ' instead of a plain text body.
            If Not String.IsNullOrWhiteSpace(res) Then
                Me.HttpContext.Response.ContentType = "text/plain"
                Return New ObjectResult(res)
            Else
                Return New EmptyResult()
            End If

        End Function

        <HttpPost>
        <Route("csvudpreceive")>
        Public Function ImportCSVUDPReceive() As IActionResult
            Return UDPReceiveControllerCore.ImportCSVUDPReceive(session, Me.Request.Body)
        End Function

    End Class

    ''' <summary>
    ''' The member names say Groups but the routes say users. The collection route takes a List body
    ''' for bulk create and update, while the routes with {UserName} act on one entry named in the
    ''' path.
    ''' </summary>
    Public Class UsersController
        Inherits RESTControllerBase

        <HttpPost>
        <Route("users")>
        Public Function CreateGroups(<FromBody()> groups As List(Of Messages.Users), <FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            Return UsersControllerCore.CreateGroups(session, groups, networknode, ldc)

        End Function

        <HttpPost>
        <Route("users/{UserName}")>
        Public Function CreateGroup(UserName As String, <FromBody()> group As Messages.Users, <FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            ' Both the path UserName and the body are passed on, and the core method decides how
            ' they relate.
            Return UsersControllerCore.CreateGroup(session, UserName, group, networknode, ldc)

        End Function

        <HttpPut>
        <Route("users")>
        Public Function UpdateGroups(<FromBody()> groups As List(Of Messages.Users), <FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            Return UsersControllerCore.UpdateGroups(session, groups, networknode, ldc)

        End Function

        <HttpPut>
        <Route("users/{UserName}")>
        Public Function UpdateGroup(UserName As String, <FromBody()> group As Messages.Users, <FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            Return UsersControllerCore.UpdateGroup(session, UserName, group, networknode, ldc)

        End Function

        <HttpDelete>
        <Route("users/{UserName}")>
        Public Function DeleteGroup(UserName As String, <FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            Return UsersControllerCore.DeleteGroup(session, UserName, networknode, ldc)

        End Function

        <HttpGet>
        <Route("users/{UserName}")>
        Public Function GetGroup(UserName As String, <FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            ' The route UserName and the False flag ask GetGroupProperties for one entry.
            Return UsersControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, UserName, networknode, ldc)

        End Function

        <HttpGet>
        <Route("users")>
        Public Function GetGroups(<FromQuery()> Optional networknode As String = Nothing, <FromQuery()> Optional ldc As String = Nothing) As IActionResult

            ' Passing True with an empty name asks the same core method for the full list.
            Return UsersControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)

        End Function

    End Class

End Namespace
