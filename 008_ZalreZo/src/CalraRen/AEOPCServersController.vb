' Exposes REST endpoints under aeopcservers and csvaeopc and forwards each request, with the
' current session, to the shared methods of AEOPCServersControllerCore, which build the action
' result. The optional networknode and ldc query values pass through unchanged on every group call
' so the core can pick a local or remote target. The CSV routes take neither value.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Partial Public Class AEOPCServersController
    Inherits RESTControllerBase

	''' <summary>
	''' Create multiple groups.
	''' </summary>
    <HttpPost, Route("aeopcservers")>
    Public Function CreateGroups(<FromBody> groups As List(Of AEOPCServers), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Create and update each come as a list overload on the collection route and a single-item
        ' overload whose route name is passed separately from the body.
        Return AEOPCServersControllerCore.CreateGroups(session, groups, networknode, ldc)
    End Function

    '''<summary>
    ''' Create a group.
    ''' </summary>
    <HttpPost, Route("aeopcservers/{name}")>
    Public Function CreateGroup(name As String, <FromBody> group As AEOPCServers, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return AEOPCServersControllerCore.CreateGroup(session, name, group, networknode, ldc)
    End Function


	''' <summary>
	''' Update multiple groups.
	''' </summary>
    <HttpPut, Route("aeopcservers")>
    Public Function UpdateGroups(<FromBody> groups As List(Of AEOPCServers), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return AEOPCServersControllerCore.UpdateGroups(session, groups, networknode, ldc)
    End Function

    '''<summary>
    ''' Update a group.
    ''' </summary>
    <HttpPut, Route("aeopcservers/{name}")>
    Public Function UpdateGroup(name As String, <FromBody> group As AEOPCServers, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return AEOPCServersControllerCore.UpdateGroup(session, name, group, networknode, ldc)
    End Function

	''' <summary>
	''' Delete a group.
	''' </summary>
    <HttpDelete, Route("aeopcservers/{name}")>
    Public Function DeleteGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return AEOPCServersControllerCore.DeleteGroup(session, name, networknode, ldc)
    End Function


	''' <summary>
	''' Get specified group.
	''' </summary>
    <HttpGet, Route("aeopcservers/{name}")>
    Public Function GetGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Passing False with the route name asks the core for one group. GetGroups below passes
        ' True with an empty name to fetch every group through the same method.
        Return AEOPCServersControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
    End Function
	''' <summary>
    ''' Gets all groups.
    ''' </summary>
    <HttpGet, Route("aeopcservers")>
    Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
		Return AEOPCServersControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
	End Function

	''' <summary>
	''' Export groups to the CSV format
	''' </summary>
    <HttpGet, Route("csvaeopc")>
    Public Function ExportCSVAEOPC() As IActionResult
        Dim result = AEOPCServersControllerCore.ExportCSVAEOPC(session)
        ' A blank or whitespace-only export yields an EmptyResult with no body. Otherwise the
        ' content type is set to text/plain before the text is wrapped in an ObjectResult.
        If Not String.IsNullOrWhiteSpace(result) Then
            Me.HttpContext.Response.ContentType = "text/plain"
            Return New ObjectResult(result)
        Else
            Return New EmptyResult()
        End If
    End Function

	''' <summary>
	''' Import groups using their CSV format
	''' </summary>
    <HttpPost, Route("csvaeopc")>
    Public Function ImportCSVAEOPC() As IActionResult
        ' The raw request body stream is handed to the core unread, so no model binding applies
        ' and the CSV is read there.
        Return AEOPCServersControllerCore.ImportCSVAEOPC(session, Me.Request.Body)
    End Function
End Class
End Namespace
