' Serves the REST endpoints for driver interfaces under the drivers path: list and single create,
' update, delete and read, plus a schema-registry test. Every action forwards to
' DriverControllerCore with the session, or its username and encrypted password, along with the
' networknode and ldc query values and any body. It returns the core's result as is. Routes
' carrying a name pass it through RouteValue first.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Imports OasComEngineBase
Imports System.Web
Namespace CalraRen
Partial Public Class DriverController
    Inherits RESTControllerBase

    ' POST {domain}:{port}/OPCREST/v2/drivers
    ' Create a new object of this type
    <Route("drivers")> <HttpPost>
    Public Function CreateDrivers(<FromBody> drivers As List(Of Driver), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return DriverControllerCore.CreateDrivers(session, drivers, networknode, ldc)
    End Function

    ' POST {domain}:{port}/OPCREST/v2/drivers/{name}
    ' Create a new object of this type
    <Route("drivers/{name}")> <HttpPost>
    Public Function CreateDriver(name As String, <FromBody> driver As Driver, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The path name goes through RouteValue and is passed to the core separately from the
        ' driver body.
        name = RouteValue(name)
        Return DriverControllerCore.CreateDriver(session, name, driver, networknode, ldc)
    End Function

    ' PUT {domain}:{port}/OPCREST/v2/drivers
    ' Update object properties
    <Route("drivers")> <HttpPut>
    Public Function UpdateDrivers(<FromBody> drivers As List(Of Driver), <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return DriverControllerCore.UpdateDrivers(session, drivers, networknode, ldc)
    End Function

    ' PUT {domain}:{port}/OPCREST/v2/drivers/{name}
    ' Update object properties
    <Route("drivers/{name}")> <HttpPut>
    Public Function UpdateDriver(name As String, <FromBody> driver As Driver, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return DriverControllerCore.UpdateDriver(session, name, driver, networknode, ldc)
    End Function

    ' DELETE {domain}:{port}/OPCREST/v2/drivers/{name}
    <Route("drivers/{name}")> <HttpDelete>
    Public Function DeleteDriver(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        Return DriverControllerCore.DeleteDriver(session, name, networknode, ldc)
    End Function

    ' GET {domain}:{port}/OPCREST/v2/drivers/{name}
    <Route("drivers/{name}")> <HttpGet>
    Public Function GetDrivers(name As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        name = RouteValue(name)
        ' Both read actions share the name GetDrivers and differ only by parameters. The single
        ' read passes False with a name, and the list read passes True with an empty name, to the
        ' same core method.
        Return DriverControllerCore.GetDriverInterfaceProperties(session.Username, session.CryptPassword, False, name, networknode, ldc)
    End Function

    ' GET {domain}:{port}/OPCREST/v2/drivers
    <Route("drivers")> <HttpGet>
    Public Function GetDrivers(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return DriverControllerCore.GetDriverInterfaceProperties(session.Username, session.CryptPassword, True, "", networknode, ldc)
    End Function

    ''' <summary>
    ''' This literal route sits beside drivers/{name} for POST. ASP.NET Core routing ranks a literal
    ''' segment above a parameter, so a POST to drivers/testschemaregistry reaches this action
    ''' rather than CreateDriver.
    ''' </summary>
    <Route("drivers/testschemaregistry")> <HttpPost>
    Public Function TestSchemaRegistry(<FromBody> request As TestSchemaRegistryRequest, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        ' The request body goes to the core whole, and no RouteValue step applies because the path
        ' carries no name.
        Return DriverControllerCore.TestSchemaRegistry(session, request, networknode, ldc)
    End Function

End Class
End Namespace
