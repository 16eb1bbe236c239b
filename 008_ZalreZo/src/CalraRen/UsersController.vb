Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen

#Region "UsersController class"
Partial Public Class UsersController

#Region "Post - Create User"
	''' <summary>
	''' Create multiple users.
	''' </summary>
	''' <param name="groups">A list of Users representing the users to be created.</param>
	<HttpPost, Route("users")>
	Public Function CreateGroups(<FromBody> groups As List(Of Messages.Users), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
		' Thin routing only. The session check, engine calls and status mapping all live in
		' UsersControllerCore. Omitted networknode and ldc arrive as Nothing, which targets this
		' server.
		Return UsersControllerCore.CreateGroups(session, groups, networknode, ldc)
	End Function

    ''' <summary>
    ''' Create a user.
    ''' </summary>
    ''' <param name="group">The user to create.</param>
    <HttpPost, Route("users/{name}")>
    Public Function CreateGroup(name As String, <FromBody> group As Messages.Users, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The route name replaces any UserName in the body before the user is added.
        Return UsersControllerCore.CreateGroup(session, name, group, networknode, ldc)
    End Function
#End Region

#Region "Put - Update User"
	'-------------------------
	'--- Update Groups
	'-------------------------
	''' <summary>
	''' Update multiple users.
	''' </summary>
	''' <param name="groups">A list of Users representing the users to be updated.</param>
	<HttpPut, Route("users")>
    Public Function UpdateGroups(<FromBody> groups As List(Of Users), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Users are only updated here, never added. Each body item must carry its UserName.
        Return UsersControllerCore.UpdateGroups(session, groups, networknode, ldc)
    End Function

	'-------------------------
	'--- Update Group
	'-------------------------
	''' <summary>
	''' Update a user.
	''' </summary>
	''' <param name="group">The user to update.</param>
	<HttpPut, Route("users/{name}")>
	Public Function UpdateGroup(name As String, <FromBody> group As Users, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return UsersControllerCore.UpdateGroup(session, name, group, networknode, ldc)
	End Function
#End Region

#Region "Delete - Delete User"

	''' <summary>
	''' Delete a user.
	''' </summary>
    <HttpDelete, Route("users/{name}")>
    Public Function DeleteGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Takes no body. It returns 404 when the engine reports that the user does not exist.
        Return UsersControllerCore.DeleteGroup(session, name, networknode, ldc)
    End Function

#End Region

#Region "Get User information"
	''' <summary>
	''' Get specified user.
	''' </summary>
    <HttpGet, Route("users/{name}")>
    Public Function GetGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' A name of "return_defaults" also returns the Password field.
        Return UsersControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
    End Function

	''' <summary>
	''' Gets all users.
	''' </summary>
    <HttpGet, Route("users")>
    Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' An empty name together with True fetches every user.
        Return UsersControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
    End Function
#End Region

End Class
#End Region
End Namespace
