' Exposes SNMP browsing over REST: walking a driver's OID tree, discovering devices from a request
' body, listing or reloading MIBs, and building a tag plan for a driver. Each action forwards to
' SNMPBrowseCore with the session resolved by the base class filter and the optional networknode
' and ldc query values, which stay Nothing when omitted.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
    Public Class SNMPBrowseController
        Inherits RESTControllerBase

        ''' <summary>
        ''' With no query string the walk starts at root "1.3.6.1.2.1" with max 2000; both values
        ''' reach SNMPBrowseCore.Walk unchanged.
        ''' </summary>
        <Route("snmpbrowse/walk/{drivername}"), HttpGet>
        Public Function Walk(drivername As String, <FromQuery> Optional root As String = "1.3.6.1.2.1", <FromQuery> Optional max As Integer = 2000, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SNMPBrowseCore.Walk(drivername, root, max, session, networknode, ldc)
        End Function

        <Route("snmpbrowse/discover"), HttpPost>
        Public Function Discover(<FromBody> request As Messages.SNMPDiscoverRequest, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SNMPBrowseCore.Discover(request, session, networknode, ldc)
        End Function

        <Route("snmpbrowse/mibs"), HttpGet>
        Public Function Mibs(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            ' The list and reload endpoints share SNMPBrowseCore.Mibs and differ only in the
            ' "list" or "reload" mode string.
            Return SNMPBrowseCore.Mibs("list", session, networknode, ldc)
        End Function

        <Route("snmpbrowse/mibs/reload"), HttpPost>
        Public Function ReloadMibs(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SNMPBrowseCore.Mibs("reload", session, networknode, ldc)
        End Function

        <Route("snmpbrowse/tagplan/{drivername}"), HttpGet>
        Public Function TagPlan(drivername As String, <FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
            Return SNMPBrowseCore.TagPlan(drivername, session, networknode, ldc)
        End Function
    End Class
End Namespace
