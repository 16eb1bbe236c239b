Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
'BACnet variable browse, discovery, and tag creation configuration
Public Class OneClickBACnetController
    Inherits RESTControllerBase
    
    '--Browse all BACnet devices
    <Route("bacnetbrowse/devices/{drivername}")>
    <HttpGet()>
    Public Function Devices(drivername As String, <FromQuery> Optional timeout As Integer = 3000) As IActionResult
        ' The request-aborted token lets browsing stop when the client disconnects; timeout is
        ' 3000 when the query omits it.
        Return OneClickBACnetCore.Devices(session, drivername, timeout, HttpContext.RequestAborted)
    End Function
            
    '--Browse objects within a BACnet device
    <Route("bacnetbrowse/objects/{drivername}/{deviceinstance}")>
    <HttpGet()>
    Public Function Objects(drivername As String, deviceinstance As UInteger) As IActionResult
        ' ModelState is invalid when the route segment cannot bind to UInteger, such as "-1" or
        ' "abc", and deviceinstance is then 0, so it must not reach the core.
        If Not (ModelState.IsValid) Then
            'Object instance was not a whole number (bad request)
            Dim ret As Messages.Response = New Messages.Response()
            ret.status = "ERROR"
            ret.messages = New List(Of String) From {"The device instance must be a whole number."}
            Return New BadRequestObjectResult(ret)
        Else
            Return OneClickBACnetCore.Objects(session, drivername, deviceinstance, HttpContext.RequestAborted)
        End If
    End Function
            
    '--Create new BACnet tags in the specified group (creates variables if they do not exist)
    <Route("bacnetbrowse/addtags/{drivername}")>
    <HttpPost()>
    Public Function AddTags(drivername As String, <FromBody> objects As List(Of Messages.BACnetObjectNode), <FromQuery> Optional taggroup As String = "", <FromQuery> Optional pollrate As Double = 1) As IActionResult
        ' An omitted taggroup arrives as "" and an omitted pollrate as 1.
        Return OneClickBACnetCore.AddTags(session, drivername, taggroup, pollrate, objects)
    End Function
End Class
End Namespace
