' Maps security-group management onto REST: create, update and read groups one at a time or as a
' list, delete single groups, and export or import the groups as CSV at a server-side path. The
' write, delete and CSV actions hand the whole session to SecurityControllerCore. The read actions
' instead pass the session's user name and encrypted password, plus a flag choosing all groups or
' one named group. The optional networknode and ldc query values are forwarded unchanged where
' accepted.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
    Public Class SecurityController
        Inherits RESTControllerBase

        <HttpPost, Route("security")>
        Public Function CreateGroups(<FromBody> groups As List(Of Messages.Security), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SecurityControllerCore.CreateGroups(session, groups, networknode, ldc)
        End Function

        ''' <summary>
        ''' The group name comes from the route and the group from the body; both go to
        ''' SecurityControllerCore.CreateGroup as separate arguments.
        ''' </summary>
        <HttpPost, Route("security/{name}")>
        Public Function CreateGroup(name As String, <FromBody> group As Messages.Security, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SecurityControllerCore.CreateGroup(session, name, group, networknode, ldc)
        End Function

        <HttpPut, Route("security")>
        Public Function UpdateGroups(<FromBody> groups As List(Of Messages.Security), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SecurityControllerCore.UpdateGroups(session, groups, networknode, ldc)
        End Function

        <HttpPut, Route("security/{name}")>
        Public Function UpdateGroup(name As String, <FromBody> group As Messages.Security, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SecurityControllerCore.UpdateGroup(session, name, group, networknode, ldc)
        End Function

        <HttpDelete, Route("security/{name}")>
        Public Function DeleteGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SecurityControllerCore.DeleteGroup(session, name, networknode, ldc)
        End Function

        <HttpGet, Route("security/{name}")>
        Public Function GetGroup(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            ' session cannot be Nothing here, because GetGroup and GetGroups are not in
            ' openOperations and the base filter throws without a usable session; False with the
            ' route name selects a single group.
            Return SecurityControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
        End Function

        <HttpGet, Route("security")>
        Public Function GetGroups(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            ' True with an empty name selects every group.
            Return SecurityControllerCore.GetGroupProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
        End Function

        <HttpPost, Route("csvsecurity/export")>
        Public Function ExportCSVSecurityToFile(<FromQuery> path As String) As IActionResult
            ' path is a required query value, passed with the session to the core; the CSV actions
            ' take no networknode or ldc.
            Return SecurityControllerCore.ExportCSVSecurityToFile(session, path)
        End Function

        <HttpPost, Route("csvsecurity/import")>
        Public Function ImportCSVSecurityFromFile(<FromQuery> path As String) As IActionResult
            Return SecurityControllerCore.ImportCSVSecurityFromFile(session, path)
        End Function
    End Class
End Namespace
