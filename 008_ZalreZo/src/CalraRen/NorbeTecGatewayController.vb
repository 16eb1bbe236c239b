' Exposes one POST test endpoint that forwards the request body and the filter-resolved session to
' NorbeTecGatewayControllerCore.Test.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
    Public Class NorbeTecGatewayController
        Inherits RESTControllerBase

        <HttpPost("seqentgateway/test")>
        Public Function Test(<FromBody> request As Messages.TestNorbeTecGatewayRequest) As IActionResult
            Return NorbeTecGatewayControllerCore.Test(session, request)
        End Function
    End Class
End Namespace
