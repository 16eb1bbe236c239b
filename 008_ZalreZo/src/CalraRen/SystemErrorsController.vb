' Serves three read-only GET endpoints for system errors. Each one hands the request straight to
' SystemErrorsControllerCore and returns its IActionResult unchanged. The all and summary routes
' pass the whole session. The bare route passes only the session's Username and CryptPassword,
' plus every optional filter.
Imports System.Web
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Namespace CalraRen
Public Class SystemErrorsController
    Inherits RESTControllerBase


    <Route("systemerrors/all")>
    <HttpGet>
    Public Function GetAll() As IActionResult
        Return SystemErrorsControllerCore.GetAllSystemErrors(session)
    End Function

    <Route("systemerrors/summary")>
    <HttpGet>
    Public Function GetSummary(<FromQuery> Optional networknode As String = Nothing,
                                <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return SystemErrorsControllerCore.GetSystemErrorsSummary(session, networknode, ldc)
    End Function


    ''' <summary>
    ''' This route has no suffix, and all five query filters are optional. A bare request therefore
    ''' reaches Core with Nothing for systemtype, group, category, networknode and ldc.
    ''' </summary>
    <Route("systemerrors")>
    <HttpGet>
    Public Function GetGroups(<FromQuery> Optional systemtype As String = Nothing,
                              <FromQuery> Optional group As String = Nothing,
                              <FromQuery> Optional category As String = Nothing,
                              <FromQuery> Optional networknode As String = Nothing,
                              <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' Forward to Core.
        Return SystemErrorsControllerCore.GetSystemErrors(session.Username, session.CryptPassword,
                                                    systemtype, group, category, networknode, ldc)
    End Function


End Class
End Namespace
