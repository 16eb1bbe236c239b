' Exposes oBIX browsing endpoints that are keyed by a driver name in the route. Each one forwards
' the session and its request data to ObixBrowseCore. Every action except AddAlarmSourceTags
' passes HttpContext.RequestAborted, so the core can stop work when the client disconnects. The
' core's Task is returned directly without Await, which is why these methods are not marked Async.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
Public Class ObixBrowseController
    Inherits RESTControllerBase

    <Route("obixbrowse/alarmsources/{driver}"), HttpGet>
    Public Function GetAlarmSources(driver As String) As Threading.Tasks.Task(Of IActionResult)
        Return ObixBrowseCore.GetAlarmSourcesAsync(session, driver, Me.HttpContext.RequestAborted)
    End Function

    ''' <summary>
    ''' This is the only synchronous action here, and it receives no cancellation token.
    ''' </summary>
    <Route("obixbrowse/alarmsources/addtags/{driver}"), HttpPost>
    Public Function AddAlarmSourceTags(driver As String, <FromBody> request As ObixAlarmTagsRequest) As IActionResult
        Return ObixBrowseCore.AddAlarmSourceTags(session, driver, request)
    End Function

    <Route("obixbrowse/testconnection"), HttpPost>
    Public Function TestConnection(<FromBody> request As ObixTestConnectionRequest) As Threading.Tasks.Task(Of IActionResult)
        Return ObixBrowseCore.TestConnectionAsync(session, request, Me.HttpContext.RequestAborted)
    End Function

    ''' <summary>
    ''' The href query value is optional. When it is omitted the core receives Nothing, which a
    ''' caller can use to ask for a root listing if the core treats it that way.
    ''' </summary>
    <Route("obixbrowse/children/{driver}"), HttpGet>
    Public Function GetChildren(driver As String, <FromQuery> Optional href As String = Nothing) As Threading.Tasks.Task(Of IActionResult)
        Return ObixBrowseCore.GetChildrenAsync(session, driver, href, Me.HttpContext.RequestAborted)
    End Function

    ''' <summary>
    ''' The depth value is bound as a string rather than a number, so parsing it and handling bad
    ''' input are left to ObixBrowseCore.
    ''' </summary>
    <Route("obixbrowse/points/{driver}"), HttpGet>
    Public Function GetPoints(driver As String, <FromQuery> Optional href As String = Nothing, <FromQuery> Optional depth As String = Nothing) As Threading.Tasks.Task(Of IActionResult)
        Return ObixBrowseCore.GetPointsAsync(session, driver, href, depth, Me.HttpContext.RequestAborted)
    End Function

    <Route("obixbrowse/addtags/{driver}"), HttpPost>
    Public Function AddPointTags(driver As String, <FromBody> request As ObixPointTagsRequest) As Threading.Tasks.Task(Of IActionResult)
        Return ObixBrowseCore.AddPointTagsAsync(session, driver, request, Me.HttpContext.RequestAborted)
    End Function

End Class
End Namespace
