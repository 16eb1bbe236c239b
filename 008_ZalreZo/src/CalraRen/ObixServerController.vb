' Reports oBIX server status only to sessions that pass FENREVELUsers.ValidUserID for the
' GetOptions operation.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
Public Class ObixServerController
    Inherits RESTControllerBase

    <Route("obixserver/status"), HttpGet>
    Public Function GetStatus() As IActionResult
        Dim errmsg As String = ""
        If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetOptions", errmsg, False) Then
            ' A failed check returns a bare 401 with no error text.
            Return Unauthorized()
        End If

        ' The status body combines configuration, licensing, host running state and watch counts
        ' by user.
        Return Ok(ZalreZo.oBIXServer.ObixServerDiagnostics.Live.StatusBody(ModuleCommon.oBIXServerEnable, ModuleCommon.oBIXServerPortNumber, ModuleCommon.oBIXServerSSLPortNumber, FENREVELLicense.oBIX_License, ZalreZo.oBIXServer.ObixServerHost.IsRunning, ZalreZo.oBIXServer.ObixServerEngine.Live.Watches.CountsByUser()))
    End Function

End Class
End Namespace
