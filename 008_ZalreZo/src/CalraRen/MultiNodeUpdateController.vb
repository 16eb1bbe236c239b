' Exposes the multi-node update REST endpoints as thin pass-throughs. Each action hands the
' inherited session, plus any bound body or query data, to the matching shared method of
' MultiNodeUpdateControllerCore and returns that method's result unchanged. This class holds no
' state and does not check the order of calls such as config, test, update and stop. Any
' sequencing the update workflow needs therefore lives in the core.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
Public Class MultiNodeUpdateController
    Inherits RESTControllerBase

    <HttpGet, Route("multinodeupdate")>
    Public Function GetState() As IActionResult
        Return MultiNodeUpdateControllerCore.GetState(session)
    End Function

    ''' <summary>
    ''' Config and passwords are saved through separate PUT routes, each with its own JSON body
    ''' type, so one can change without resending the other.
    ''' </summary>
    <HttpPut, Route("multinodeupdate/config")>
    Public Function SaveConfig(<FromBody> req As MultiNodeUpdateControllerCore.ConfigRequest) As IActionResult
        Return MultiNodeUpdateControllerCore.SaveConfig(session, req)
    End Function

    <HttpPut, Route("multinodeupdate/passwords")>
    Public Function SavePasswords(<FromBody> req As MultiNodeUpdateControllerCore.PasswordsRequest) As IActionResult
        Return MultiNodeUpdateControllerCore.SavePasswords(session, req)
    End Function

    <HttpGet, Route("multinodeupdate/folder")>
    Public Function Folder() As IActionResult
        Return MultiNodeUpdateControllerCore.Folder(session)
    End Function

    ''' <summary>
    ''' When the query omits them, prereleaseKey defaults to an empty string and clearPrerelease to
    ''' False. A plain POST to multinodeupdate/latest therefore reaches the core as ("", False).
    ''' </summary>
    <HttpPost, Route("multinodeupdate/latest")>
    Public Function CheckLatest(<FromQuery> Optional prereleaseKey As String = "",
                                <FromQuery> Optional clearPrerelease As Boolean = False) As IActionResult
        Return MultiNodeUpdateControllerCore.CheckLatest(session, prereleaseKey, clearPrerelease)
    End Function

    <HttpPost, Route("multinodeupdate/test")>
    Public Function Test(<FromBody> req As MultiNodeUpdateControllerCore.TestRequest) As IActionResult
        Return MultiNodeUpdateControllerCore.Test(session, req)
    End Function

    <HttpPost, Route("multinodeupdate/update")>
    Public Function StartUpdate(<FromBody> req As MultiNodeUpdateControllerCore.CredsRequest) As IActionResult
        Return MultiNodeUpdateControllerCore.StartUpdate(session, req)
    End Function

    <HttpPost, Route("multinodeupdate/stop")>
    Public Function StopRun() As IActionResult
        Return MultiNodeUpdateControllerCore.StopRun(session)
    End Function

    ''' <summary>
    ''' The node is read only from the query string, not from a body, so clients must send it as
    ''' ?node=.
    ''' </summary>
    <HttpPost, Route("multinodeupdate/cancelverify")>
    Public Function CancelVerify(<FromQuery> node As String) As IActionResult
        Return MultiNodeUpdateControllerCore.CancelVerify(session, node)
    End Function

End Class
End Namespace
