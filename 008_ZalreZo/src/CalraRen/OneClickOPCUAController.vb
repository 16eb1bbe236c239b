' Handles OPC UA configuration requests. Browsing and tag creation go straight to
' OneClickOPCUACore with the session. Endpoint listing and server discovery instead call OASOPCUA
' with the session's username and encrypted password, then reshape the reply. That reply is an
' object array: the first element is a status string and the second is the payload or an error
' message. A status other than "Success" becomes a 400 carrying that message, and a null or empty
' reply becomes a 200 with an empty list.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
'OPCUA variable browse, discovery, and tag creation configuration
Public Class OneClickOPCUAController
    Inherits RESTControllerBase
    
    '--Browse objects within an OPCUA device
    <Route("opcuabrowse/{drivername}")> 
    <HttpGet()> 
    Public Function Browse(drivername As String, <FromQuery> Optional node As String = "") As IActionResult
        Return OneClickOPCUACore.Browse(session, drivername, node)
    End Function
            
    '--Create new OPCUA tags in the specified group (creates variables if they do not exist)
    <Route("opcuabrowse/addtags/{drivername}")>
    <HttpPost()>
    Public Function AddTags(drivername As String, <FromBody> variables As List(Of Messages.OPCUAVariableNode), <FromQuery> Optional taggroup As String = "", <FromQuery> Optional pollrate As Double = 1) As IActionResult
        ' Tag group defaults to empty and poll rate to 1; both reach the core along with the
        ' posted variable list.
        Return OneClickOPCUACore.AddTags(session, drivername, taggroup, pollrate, variables)
    End Function

    ''' <summary>
    ''' Get endpoints available on the specified OPC UA Server
    ''' </summary>
    <Route("opcuaendpoints")>
    <HttpGet>
    Public Function GetEndpoints(<FromQuery> url As String) As IActionResult
        ' A missing or blank URL is rejected before any server call is made.
        If String.IsNullOrWhiteSpace(url) Then
            Return New BadRequestObjectResult(New With {.status = "Error", .message = "Server URL required"})
        End If
        Dim READRESULT = TryCast(OASOPCUA.OPCUAGetEndPoints(session.Username, session.CryptPassword, url, False), Object())
        ' A reply that is not an object array casts to Nothing and, like an empty array, is
        ' reported as success with no endpoints.
        If READRESULT Is Nothing OrElse READRESULT.Length = 0 Then Return New OkObjectResult(New With {.endpoints = Array.Empty(Of String)()})
        If CStr(READRESULT(0)) <> "Success" Then
            ' For a one-element reply such as {"Failed"} the fixed text is used; a non-string
            ' second element yields a null message.
            Dim getEndpointsErr = If(READRESULT.Length > 1, TryCast(READRESULT(1), String), "Could not get endpoints")
            Return New ObjectResult(New With {.status = "Error", .message = getEndpointsErr}) With {.StatusCode = 400}
        End If
        ' A payload of any type other than a string array falls back to an empty endpoints list.
        Dim endpoints = TryCast(READRESULT(1), String())
        Return New OkObjectResult(New With {.endpoints = If(endpoints, Array.Empty(Of String)())})
    End Function

    ''' <summary>
    ''' Discover OPC UA Servers at the specified host
    ''' </summary>
    <Route("opcuaservers")>
    <HttpGet>
    Public Function DiscoverServers(<FromQuery> Optional host As String = "localhost") As IActionResult
        ' A blank host is treated the same as an omitted one.
        If String.IsNullOrWhiteSpace(host) Then host = "localhost"
        Dim READRESULT = TryCast(OASOPCUA.OPCUADiscoverServers(session.Username, session.CryptPassword, host), Object())
        If READRESULT Is Nothing OrElse READRESULT.Length = 0 Then Return New OkObjectResult(New With {.servers = Array.Empty(Of Object)()})
        If CStr(READRESULT(0)) <> "Success" Then
            Dim discoverErr = If(READRESULT.Length > 1, TryCast(READRESULT(1), String), "Discovery failed")
            Return New ObjectResult(New With {.status = "Error", .message = discoverErr}) With {.StatusCode = 400}
        End If
        ' Anything other than a list of string arrays leaves servers empty and still returns a
        ' 200.
        Dim results = TryCast(READRESULT(1), List(Of String()))
        Dim servers As New List(Of Object)
        If results IsNot Nothing Then
            For Each serverInfo In results
                ' Fields are read by position: name, URL, security mode, security policy, profile.
                ' Shorter entries get empty strings for the missing fields, so a two-element entry
                ' keeps only name and URL. Null entries and entries with fewer than two elements
                ' are dropped.
                If serverInfo IsNot Nothing AndAlso serverInfo.Length >= 5 Then
                    servers.Add(New With {.name = serverInfo(0), .url = serverInfo(1),
                                          .securityMode = serverInfo(2), .securityPolicy = serverInfo(3), .profile = serverInfo(4)})
                ElseIf serverInfo IsNot Nothing AndAlso serverInfo.Length >= 4 Then
                    servers.Add(New With {.name = serverInfo(0), .url = serverInfo(1),
                                          .securityMode = serverInfo(2), .securityPolicy = serverInfo(3), .profile = ""})
                ElseIf serverInfo IsNot Nothing AndAlso serverInfo.Length >= 2 Then
                    servers.Add(New With {.name = serverInfo(0), .url = serverInfo(1),
                                          .securityMode = "", .securityPolicy = "", .profile = ""})
                End If
            Next
        End If
        Return New OkObjectResult(New With {.servers = servers})
    End Function
End Class
End Namespace
