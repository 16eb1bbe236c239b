' Routes certificate tooling, OPC UA client and server trust stores, database TLS trust and broker
' client trust to CertControllerCore, one action per operation. Most actions pass the session and
' the bound request straight through. Three actions do their own work: the expiry sweep and the
' two own-certificate downloads each check for a session with a non-empty username and return 401
' otherwise. Adding and removing trust share one core method per store, told apart by a boolean.
Imports Microsoft.AspNetCore.Mvc
Imports FENREVELSecurity
Imports ToolboxVB

Namespace CalraRen
Public Class CertController
    Inherits RESTControllerBase

    <Route("certinspect"), HttpPost()>
    Public Function InspectCertificate(<FromBody> req As CertInspectRequest) As IActionResult
        ' Request.IsHttps tells the core whether the call came over HTTPS; convert, CSR,
        ' self-sign, server trust import, and broker client trust and untrust pass the same flag.
        Return CertControllerCore.InspectCertificate(session, req, Request.IsHttps)
    End Function

    <Route("certconvert"), HttpPost()>
    Public Function ConvertCertificate(<FromBody> req As CertConvertRequest) As IActionResult
        Return CertControllerCore.ConvertCert(session, req, Request.IsHttps)
    End Function

    <Route("certcsr"), HttpPost()>
    Public Function GenerateCsr(<FromBody> req As CertCsrRequest) As IActionResult
        Return CertControllerCore.GenerateCsr(session, req, Request.IsHttps)
    End Function

    <Route("certprobe"), HttpPost()>
    Public Function ProbeTls(<FromBody> req As CertProbeRequest) As IActionResult
        Return CertControllerCore.CertProbe(session, req)
    End Function

    <Route("certstore"), HttpGet()>
    Public Function CertStore() As IActionResult
        Return CertControllerCore.CertStore(session)
    End Function

    <Route("certinventory"), HttpGet()>
    Public Function Inventory(<FromQuery> Optional networknode As String = Nothing, <FromQuery> Optional ldc As String = Nothing) As IActionResult
        Return CertControllerCore.Inventory(session, networknode, ldc)
    End Function

    <Route("certexpiry/sweep"), HttpPost()>
    Public Function RunExpirySweep() As IActionResult
        ' A missing session or empty username gets 401 here rather than in the core; the sweep
        ' then runs within this request, and the reply only reports that it ran, not what it
        ' found.
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        ModuleCertExpiry.RunSweepNow()
        Return New OkObjectResult(New With {.status = "OK", .ran = True})
    End Function

    <Route("opcua/trust/{store}"), HttpGet()>
    Public Function OpcuaTrustList(store As String) As IActionResult
        Return CertControllerCore.OpcuaTrustList(session, store)
    End Function

    <Route("opcua/trust/{thumbprint}"), HttpPost()>
    Public Function OpcuaTrust(thumbprint As String) As IActionResult
        ' True adds the thumbprint to trust; OpcuaUntrust passes False to the same core method.
        Return CertControllerCore.OpcuaSetTrust(session, thumbprint, True)
    End Function

    <Route("opcuaserver/trust/{store}"), HttpGet()>
    Public Function OpcuaServerTrustList(store As String) As IActionResult
        Return CertControllerCore.OpcuaServerTrustList(session, store)
    End Function

    <Route("opcuaserver/trust/{thumbprint}"), HttpPost()>
    Public Function OpcuaServerTrust(thumbprint As String) As IActionResult
        Return CertControllerCore.OpcuaServerSetTrust(session, thumbprint, True)
    End Function

    <Route("opcuaserver/trust/{thumbprint}"), HttpDelete()>
    Public Function OpcuaServerUntrust(thumbprint As String) As IActionResult
        Return CertControllerCore.OpcuaServerSetTrust(session, thumbprint, False)
    End Function

    <Route("opcuaserver/trustimport"), HttpPost()>
    Public Function OpcuaServerImport(<FromBody> req As CertTrustClientRequest) As IActionResult
        Return CertControllerCore.OpcuaServerImport(session, req, Request.IsHttps)
    End Function

    <Route("opcuaserver/owncert"), HttpGet()>
    Public Function OpcuaServerOwnCert() As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim fileName As String = ""
        ' fileName starts empty and is used afterwards as the download file name.
        Dim der As Byte() = ClassOPCUAServerTrust.OwnCertDer(fileName)
        ' Null bytes and zero-length bytes both count as no certificate and return 404 with a text
        ' message.
        If der Is Nothing OrElse der.Length = 0 Then Return New NotFoundObjectResult("FENREVEL OPC UA server certificate not found.")
        ' The DER bytes are sent as a file download with the X.509 CA certificate media type.
        Return New FileContentResult(der, "application/x-x509-ca-cert") With {.FileDownloadName = fileName}
    End Function

    <Route("dbtrust"), HttpGet()>
    Public Function DbTrustList() As IActionResult
        Return CertControllerCore.DbTrustList(session)
    End Function

    <Route("dbtrust/capture"), HttpPost()>
    Public Function DbTrustCapture(<FromBody> req As DbTrustCaptureRequest) As IActionResult
        Return CertControllerCore.DbTrustCapture(session, req)
    End Function

    <Route("dbtrust/import"), HttpPost()>
    Public Function DbTrustImport(<FromBody> req As DbTrustImportRequest) As IActionResult
        Return CertControllerCore.DbTrustImport(session, req)
    End Function

    <Route("dbtrust"), HttpDelete()>
    Public Function DbTrustRemove(host As String) As IActionResult
        ' The route has no {host} segment, so host is bound from elsewhere in the request, such as
        ' the query string.
        Return CertControllerCore.DbTrustRemove(session, host)
    End Function

    <Route("dbtlstest"), HttpPost()>
    Public Function DbTlsTest(<FromBody> req As DbTrustCaptureRequest) As IActionResult
        ' This reuses the capture request type, so a TLS test takes the same inputs as capturing
        ' trust.
        Return CertControllerCore.DbTlsTest(session, req)
    End Function

    <Route("certtrustbroker"), HttpPost()>
    Public Function TrustBroker(<FromBody> req As CertTrustBrokerRequest) As IActionResult
        Return CertControllerCore.TrustBroker(session, req)
    End Function

    <Route("certselfsign"), HttpPost()>
    Public Function GenerateSelfSigned(<FromBody> req As CertSelfSignRequest) As IActionResult
        Return CertControllerCore.GenerateSelfSigned(session, req, Request.IsHttps)
    End Function

    <Route("certhostnames"), HttpGet()>
    Public Function CertHostNames() As IActionResult
        Return CertControllerCore.HostNames(session)
    End Function

    <Route("certtrustclient"), HttpPost()>
    Public Function TrustClient(<FromBody> req As CertTrustClientRequest) As IActionResult
        Return CertControllerCore.TrustClientOnBroker(session, req, Request.IsHttps)
    End Function

    <Route("certtrustedclients"), HttpGet()>
    Public Function TrustedClients() As IActionResult
        Return CertControllerCore.ListTrustedClients(session)
    End Function

    <Route("certuntrustclient"), HttpPost()>
    Public Function UntrustClient(<FromBody> req As CertUntrustClientRequest) As IActionResult
        Return CertControllerCore.UntrustClient(session, req, Request.IsHttps)
    End Function

    <Route("opcua/trust/{thumbprint}"), HttpDelete()>
    Public Function OpcuaUntrust(thumbprint As String) As IActionResult
        Return CertControllerCore.OpcuaSetTrust(session, thumbprint, False)
    End Function

    <Route("opcua/owncert"), HttpGet()>
    Public Function OpcuaOwnCert() As IActionResult
        If session Is Nothing OrElse session.Username = "" Then Return New UnauthorizedResult()
        Dim fileName As String = ""
        ' This follows the same flow as the server own-certificate download but reads the client
        ' certificate through ClassOPCUATrust.
        Dim der As Byte() = ClassOPCUATrust.OwnCertDer(fileName)
        If der Is Nothing OrElse der.Length = 0 Then
            Return New NotFoundObjectResult("FENREVEL OPC UA client certificate not found.")
        End If
        Return New FileContentResult(der, "application/x-x509-ca-cert") With {.FileDownloadName = fileName}
    End Function

End Class

End Namespace
