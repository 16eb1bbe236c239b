Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Imports System.Web

Namespace CalraRen

    ''' <summary>
    ''' Thin wrapper: each action passes the caller's session and the optional networknode and ldc
    ''' query values to LDCControllerCore.
    ''' </summary>
    Public Class LDCController
        Inherits RESTControllerBase

        ' create with list of groups properties
        <HttpPost>
        <Route("ldc")>
        Public Function CreateGroups(<FromBody> groups As List(Of Messages.LDC), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult

            Return LDCControllerCore.CreateGroups(session, groups, networknode, ldc)
        End Function
        ' create group with props
        <HttpPost>
        <Route("ldc/{name}")>
        Public Function CreateGroup(name As String, <FromBody> group As Messages.LDC, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult

            ' Every action taking {name} does the same, and they must stay alike.
            name = RouteValue(name)
            Return LDCControllerCore.CreateGroup(session, name, group, networknode, ldc)
        End Function

        ' update with list of groups properties
        <HttpPut>
        <Route("ldc")>
        Public Function UpdateGroups(<FromBody> groups As List(Of Messages.LDC), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult

            Return LDCControllerCore.UpdateGroups(session, groups, networknode, ldc)
        End Function
        ' update group with props
        <HttpPut>
        <Route("ldc/{name}")>
        Public Function UpdateGroup(name As String, <FromBody> group As Messages.LDC, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult

            name = RouteValue(name)
            Return LDCControllerCore.UpdateGroup(session, name, group, networknode, ldc)
        End Function

        ' delete group with name
        <HttpDelete>
        <Route("ldc/{name}")>
        Public Function DeleteGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult

            name = RouteValue(name)
            Return LDCControllerCore.DeleteGroup(session, name, networknode, ldc)
        End Function

        ' get the list of trying LDCs
        <HttpGet>
        <Route("ldc/trying")>
        Public Function GetTrying(<FromQuery> Optional networknode As String = Nothing) As IActionResult

            ' Literal segments outrank {name} in routing. GET ldc/trying and ldc/connected always
            ' reach these actions, so a group with either name cannot be read through ldc/{name}.
            Return LDCControllerCore.GetTrying(session, networknode)
        End Function

        ' get the list of connected LDCs
        <HttpGet>
        <Route("ldc/connected")>
        Public Function GetConnected(<FromQuery> Optional networknode As String = Nothing) As IActionResult

            Return LDCControllerCore.GetConnected(session, networknode)
        End Function

        ' get group defined with groupname
        <HttpGet>
        <Route("ldc/{name}")>
        Public Function GetGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult

            name = RouteValue(name)
            ' False asks for the single group given by name. This call passes the user name and
            ' encrypted password rather than the session.
            Return LDCControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
        End Function

        ' get group of LDCs that have been defined with properties
        <HttpGet>
        <Route("ldc")>
        Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult

            ' True with an empty name asks for every defined group.
            Return LDCControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
        End Function

        ' export CSV group of LDCs that have been defined with properties
        <HttpGet>
        <Route("csvldc")>
        Public Function ExportCSVLDC() As IActionResult

            Dim Results As String = LDCControllerCore.ExportCSVLDC(session)

            ' An empty or whitespace export returns an empty 200 response, not 404.
            If Not String.IsNullOrWhiteSpace(Results) Then
                Me.HttpContext.Response.ContentType = "text/plain"
                Return New ObjectResult(Results)

            Else

                Return New EmptyResult

            End If

        End Function
        ' import CSV group of LDCs that have been defined with properties
        <HttpPost>
        <Route("csvldc")>
        Public Function ImportCSVLDC() As IActionResult

            ' The CSV is not model-bound. The raw body stream goes to the core, which reads it.
            Return LDCControllerCore.ImportCSVLDC(session, Me.Request.Body)
        End Function

    End Class

End Namespace
