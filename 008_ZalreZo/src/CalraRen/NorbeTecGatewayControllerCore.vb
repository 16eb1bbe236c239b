' Answers a request to test the link to a peer NorbeTec Gateway. The request is checked first, the
' port is settled, and then a single call to ClassNorbeTecGatewayForwarder.TestConnection does the
' test. Its status and detail strings are passed back to the caller as JSON, except when the
' detail reports a security failure.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages


Namespace CalraRen

''' <summary>
''' Tests the connection to a peer NorbeTec Gateway and reports the gateway's answer,
''' or the reason it could not be reached.
''' </summary>
Friend Class NorbeTecGatewayControllerCore

    Friend Shared Function Test(Session As WebRESTSession,
                                Request As TestNorbeTecGatewayRequest) As IActionResult
        ' A null request or a blank host still returns HTTP 200. The error is reported in the
        ' body's status and message fields, not as an error status code.
        If Request Is Nothing OrElse String.IsNullOrWhiteSpace(Request.Host) Then
            Return New OkObjectResult(New With {.status = "error", .message = "Gateway Host is required"})
        End If

        ' A port of zero or less, including an unset value, falls back to
        ' NorbeTecGatewayOptions.DefaultPort.
        Dim port As Integer = If(Request.Port > 0, Request.Port, NorbeTecGatewayOptions.DefaultPort)
        Dim result() As String = ClassNorbeTecGatewayForwarder.TestConnection(Session.Username,
                                                                           Session.CryptPassword,
                                                                           Request.Host,
                                                                           port,
                                                                           Request.ApiKey,
                                                                           Request.AcceptUntrustedCertificate)
        ' Element 0 is the status and the optional element 1 is the detail. With only one element,
        ' the message becomes an empty string.
        If result Is Nothing OrElse result.Length = 0 Then Throw New RESTNetworkException
        Dim status As String = If(result(0), "")
        Dim detail As String = If(result.Length > 1, result(1), "")
        ' A detail containing "Invalid Security Access" becomes a 401 with no body, and the status
        ' is dropped.
        If detail.Contains("Invalid Security Access") Then Return New UnauthorizedResult()
        Return New OkObjectResult(New With {.status = status, .message = detail})
    End Function

End Class
End Namespace
