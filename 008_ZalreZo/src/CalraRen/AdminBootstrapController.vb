Imports System.Net
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Namespace CalraRen

''' <summary>
''' Bootstrap controller used during first-time initialization before users/passwords exist.
''' 
''' Endpoints:
'''  - GET  admin/bootstrapstatus   : whether bootstrap is required
'''  - POST admin/createadmin       : create initial security user + password
''' </summary>
Public Class AdminBootstrapController
    Inherits RESTControllerBase


    ''' <summary>
    ''' Decides whether the caller counts as local for the bootstrap endpoints. Any exception, such
    ''' as a failed DNS lookup, falls through to False, so an error denies rather than grants.
    ''' </summary>
    Private Function IsLocalConnection() As Boolean
        Try
            Dim ra = HttpContext?.Connection?.RemoteIpAddress
            If ra Is Nothing Then Return False

            ' Treat loopback as local (includes 127.0.0.1 and ::1)
            If IPAddress.IsLoopback(ra) Then Return True

            ' Normalize IPv4/IPv6 to IPv6 form
            Dim v6 = ra.MapToIPv6()

            ' Convenience: same-address connections
            Dim la = HttpContext?.Connection?.LocalIpAddress
            ' Both sides are compared in IPv6-mapped form, so an IPv4 address matches its mapped
            ' IPv6 equivalent.
            If la IsNot Nothing AndAlso la.MapToIPv6().Equals(v6) Then Return True

            ' If the remote IP matches any IP on this host, consider it local
            For Each ip As IPAddress In Dns.GetHostAddresses(Dns.GetHostName())
                If ip.MapToIPv6().Equals(v6) Then Return True
            Next
        Catch
        End Try

        Return False
    End Function

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>Get bootstrap status.</summary>
    <HttpGet("admin/bootstrapstatus")>
    Public Function BootstrapStatus() As IActionResult
        ' Only the locality flag is computed here; this controller rejects no caller itself.
        Return AdminBootstrapControllerCore.BootstrapStatus(IsLocalConnection())
    End Function

    ''' <summary>Create initial admin user.</summary>
    <HttpPost("admin/createadmin")>
    Public Function CreateAdmin(<FromBody> cred As Credential) As IActionResult
        Return AdminBootstrapControllerCore.CreateAdmin(IsLocalConnection(), cred)
    End Function

End Class

End Namespace
