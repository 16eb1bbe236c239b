' Exposes reading the audit trail and getting or setting its options over HTTP. Each action passes
' the inherited session and its query or body arguments to AuditTrailControllerCore and returns
' that result unchanged.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class AuditTrailController
    Inherits RESTControllerBase

    <HttpGet()> <Route("audittrail")>
    Public Function GetAuditTrail(<FromQuery> Optional max As Integer = 1000, <FromQuery> Optional fromUtc As Long = 0, <FromQuery> Optional toUtc As Long = 0) As IActionResult
        Return AuditTrailControllerCore.GetAuditTrail(session, max, fromUtc, toUtc)
    End Function

    <HttpGet()> <Route("audittrailoptions")>
    Public Function GetAuditTrailOptions() As IActionResult
        Return AuditTrailControllerCore.GetAuditTrailOptions(session)
    End Function

    <HttpPut()> <Route("audittrailoptions")>
    Public Function PutAuditTrailOptions(<FromBody> body As AuditTrailOptions) As IActionResult
        Return AuditTrailControllerCore.PutAuditTrailOptions(session, body)
    End Function

End Class
End Namespace
