' Exposes Allen-Bradley browse endpoints that follow a flow of listing programs, then a program's
' variables, then adding chosen variables as tags. The optional networknode and ldc query values
' are forwarded unchanged to OneClickABCore. Unlike the other controllers, these calls pass
' session after the route values rather than first.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
Public Class OneClickABController
    Inherits RESTControllerBase


    <HttpGet(), Route("abbrowse/getprograms/{drivername}")>
    Public Function GetABPrograms(drivername As String, <FromQuery> Optional networknode As String = Nothing,
                                  <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return OneClickABCore.GetABPrograms(drivername, session, networknode, ldc)
    End Function

    <HttpGet(), Route("abbrowse/getvariables/{drivername}/{program}")>
    Public Function GetABVariables(drivername As String, program As String, <FromQuery> Optional networknode As String = Nothing,
                                   <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return OneClickABCore.GetABVariables(drivername, program, session, networknode, ldc)
    End Function

    ''' <summary>
    ''' The variables come from the JSON body. When the query omits them, taggroup defaults to an
    ''' empty string and pollrate to 1. The raw Request.Body stream is passed alongside the already
    ''' bound list.
    ''' </summary>
    <HttpPost(), Route("abbrowse/addtags/{drivername}/{drivertype}")>
    Public Function AddTags(drivername As String, drivertype As String, <FromBody> abvariables As List(Of Messages.ABVariable),
                            <FromQuery> Optional taggroup As String = "", <FromQuery> Optional pollrate As Double = 1,
                            <FromQuery> Optional networknode As String = Nothing,
                            <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return OneClickABCore.AddTags(drivername, drivertype, taggroup, pollrate, abvariables, session, Me.Request.Body, networknode, ldc)
    End Function

End Class
End Namespace
