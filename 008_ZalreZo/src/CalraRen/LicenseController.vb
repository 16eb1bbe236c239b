' REST endpoints under the "license" route, each of which hands the request, with the caller's
' session, to LicenseControllerCore and returns its result unchanged. Only SetKey does work of its
' own: it reads the raw request body as the key text. The prereleaseKey query value defaults to an
' empty string when it is omitted.
Imports Microsoft.AspNetCore.Mvc
Imports System.IO
Namespace CalraRen
    Public Class LicenseController
        Inherits RESTControllerBase

        <HttpGet>
        <Route("license")>
        Public Function GetLicense() As IActionResult

            Return LicenseControllerCore.GetLicense(session)
        End Function
        <HttpPost>
        <Route("license/key")>
        Public Function SetKey() As IActionResult

            ' The key arrives as the plain body text rather than as bound JSON, so the whole body,
            ' including any trailing newline, becomes the key.
            Dim Reader As New StreamReader(Request.Body)
            Dim Key As String = Reader.ReadToEnd()
            ' Closing the reader also closes the request body stream it wraps, so the body cannot
            ' be read again after this point.
            Reader.Close()

            Return LicenseControllerCore.SetLicenseKey(session, Key)
        End Function
        <HttpPost>
        <Route("license/kill")>
        Public Function Kill() As IActionResult

            Return LicenseControllerCore.KillLicense(session)
        End Function
        <HttpPost>
        <Route("license/maintenance")>
        Public Function Maintenance(<FromQuery> month As Integer, <FromQuery> day As Integer, <FromQuery> year As Integer) As IActionResult

            ' The three query integers are passed on exactly as received, with no date is built
            ' here.
            Return LicenseControllerCore.UpdateMaintenance(session, month, day, year)
        End Function
        <HttpGet>
        <Route("license/versions")>
        Public Function UpdateInfo(<FromQuery> Optional prereleaseKey As String = "") As IActionResult

            Return LicenseControllerCore.GetUpdateInfo(session, prereleaseKey)
        End Function
        <HttpPost>
        <Route("license/updateversion")>
        Public Function StartUpdate(<FromQuery> Optional prereleaseKey As String = "") As IActionResult

            Return LicenseControllerCore.StartUpdateVersion(session, prereleaseKey)
        End Function
    End Class
End Namespace
