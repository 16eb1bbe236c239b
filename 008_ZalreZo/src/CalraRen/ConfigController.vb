' Exposes configuration, status, support-bundle and system-transfer HTTP endpoints, each action
' mapping a route to a call on a core class such as ConfigControllerCore,
' SystemTransferControllerCore or a per-area controller core. Most actions pass the inherited
' session and the optional networknode and ldc query values straight through and return whatever
' IActionResult the core builds. A few actions do work of their own. The CSV tag export runs three
' permission checks before asking the core for text, and the header endpoint splits a comma list
' into an array. The defaults endpoint chooses a core by configuration type name. The POST export
' reads the request body as the column list and then reuses the GET export path.
Imports System.IO
Imports Microsoft.AspNetCore.Authorization
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports Newtonsoft.Json

Namespace CalraRen
Partial Public Class ConfigController
    Inherits RESTControllerBase

#Region "Export"

    ''' <summary>
    ''' Serves tag data as plain text; ref and columns have no source attribute, so they come from
    ''' default model binding, while networknode, ldc and groups come from the query string.
    ''' </summary>
    <Route("csvtags")>
    <HttpGet>
    Public Function ExportCSVTags(Optional ByVal ref As String = "", Optional ByVal columns As String = "",
                                  <FromQuery> Optional ByVal networknode As String = Nothing,
                                  <FromQuery> Optional ByVal ldc As String = Nothing,
                                  <FromQuery> Optional ByVal groups As Boolean = False) As IActionResult
        ' ---------------------------------------------------------------------
        ' Check the user permissions for this API
        ' ---------------------------------------------------------------------
        Dim errMessage As String = ""

        ' The caller must pass all three permission checks in this order. The first failure
        ' returns 401 at once and the later checks are skipped, so a user lacking only GetTagNames
        ' still gets 401.
        If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagParameter", errMessage, False) Then
            Return New UnauthorizedResult()
        End If
        If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagGroupNames", errMessage, False) Then
            Return New UnauthorizedResult()
        End If
        If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagNames", errMessage, False) Then
            Return New UnauthorizedResult()
        End If

        ' LDCCred() is passed to the core alongside the session. The columns string reaches the
        ' core as given here, or already trimmed when it comes from the POST variant.
        Dim res As String = ConfigControllerCore.ExportCSVTags(session, ref, columns, networknode, ldc, groups, LDCCred())

        HttpContext.Response.ContentType = "text/plain"

        ' A Nothing or whitespace-only result from the core is sent as an empty string, so the
        ' client receives an empty text body rather than a null object result.
        Return New ObjectResult(If(String.IsNullOrWhiteSpace(res), "", res))
    End Function

    <Route("csvtags/header")>
    <HttpGet>
    Public Function GetCSVTagHeader(<FromQuery> Optional ByVal networknode As String = Nothing,
                                    <FromQuery> Optional ByVal ldc As String = Nothing) As IActionResult
        ' The header depends only on the target node and ldc; the session is not passed to the
        ' core for this call.
        Dim header As String = ConfigControllerCore.GetCSVTagHeader(networknode, ldc)
        ' A null, empty or whitespace-only header yields an EmptyResult, which is a 200 response
        ' with no body, instead of an empty array.
        If String.IsNullOrWhiteSpace(header) Then
            Return New EmptyResult
        End If

        ' StringSplitOptions.None keeps empty fields. For example, "Name,,Value" gives three
        ' entries with an empty middle one, and the resulting array is serialized as the response
        ' body.
        Return New ObjectResult(header.Split(","c, StringSplitOptions.None))
    End Function

    <Route("saveconfig")>
    <HttpPost>
    Public Function SaveConfiguration(
        <FromBody> ByVal config As Messages.Config,
        <FromQuery> Optional ByVal networknode As String = Nothing,
        <FromQuery> Optional ByVal ldc As String = Nothing
    ) As IActionResult
        ' The posted config body and the target node are handed to the core, which builds the
        ' whole response, status code included.
        Return ConfigControllerCore.SaveConfiguration(session, config, networknode, ldc)
    End Function

    <Route("loadconfig")>
    <HttpPost>
    Public Function LoadConfiguration(
        <FromBody> ByVal config As Messages.Config,
        <FromQuery> Optional ByVal networknode As String = Nothing,
        <FromQuery> Optional ByVal ldc As String = Nothing
    ) As IActionResult
        Return ConfigControllerCore.LoadConfiguration(session, config, networknode, ldc)
    End Function

#End Region

    <Route("systemstatus")>
    <HttpGet>
    Public Function GetSystemStatus(<FromQuery> Optional ByVal networknode As String = Nothing,
                                    <FromQuery> Optional ByVal ldc As String = Nothing) As IActionResult
        ' The status is fetched first and is returned only if the GetSystemStatus permission check
        ' below passes; otherwise the caller gets 401.
        Dim stat As String = ConfigControllerCore.GetSystemStatus(session, networknode, ldc)

        ' ---------------------------------------------------------------------
        ' Check the user permissions for this API
        ' ---------------------------------------------------------------------
        Dim errMessage As String = ""

        If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetSystemStatus", errMessage, False) Then
            Return New UnauthorizedResult()
        End If

        HttpContext.Response.ContentType = "text/plain"

        ' Uses the same null-to-empty-string handling as the CSV export, with the response also
        ' marked as text/plain.
        Return New ObjectResult(If(String.IsNullOrWhiteSpace(stat), "", stat))
    End Function

    <Route("nodeversion")>
    <HttpGet>
    Public Function GetNodeVersion(<FromQuery>
                                   ByVal node As String
                                   ) As IActionResult
        ' Only the node name from the query is passed; no session is given to the core for this
        ' lookup.
        Return ConfigControllerCore.GetNodeVersion(node)
    End Function

    <Route("networknodes")>
    <HttpGet>
    Public Function GetNetworkNodes() As IActionResult
        Return ConfigControllerCore.GetNetworkNodes(session)
    End Function

    <Route("driverstatus")>
    <HttpGet>
    Public Function GetDriverStatus() As IActionResult
        Return ConfigControllerCore.GetDriverStatus(session)
    End Function

    <Route("dataloggingstatus")>
    <HttpGet>
    Public Function GetDataLoggingStatus() As IActionResult
        Return ConfigControllerCore.GetDataLoggingStatus(session)
    End Function

    <Route("alarmloggingstatus")>
    <HttpGet>
    Public Function GetAlarmLoggingStatus() As IActionResult
        Return ConfigControllerCore.GetAlarmLoggingStatus(session)
    End Function

    <Route("dataroutestatus")>
    <HttpGet>
    Public Function GetDataRouteStatus() As IActionResult
        Return ConfigControllerCore.GetDataRouteStatus(session)
    End Function

    <Route("systeminfo")>
    <HttpGet>
    Public Function GetSystemInfo() As IActionResult
        Return ConfigControllerCore.GetSystemInfo(session)
    End Function

#Region "support bundle"

    <Route("supportbundle")>
    <HttpPost>
    Public Function BuildSupportBundle(
        <FromBody> ByVal req As SupportBundleRequest
    ) As IActionResult
        Return SupportBundleControllerCore.BuildSupportBundle(session, req)
    End Function

#End Region

#Region "system transfer"

    <Route("systemexport")>
    <HttpPost>
    Public Function SystemExport(
        <FromBody> ByVal req As SystemExportRequest
    ) As IActionResult
        ' Request.IsHttps tells the core whether this call arrived over HTTPS. The same flag is
        ' also passed by import, restore, pull and the allow-transfer setter.
        Return SystemTransferControllerCore.ExportSystem(session, req, Request.IsHttps)
    End Function

    <Route("systemimport")>
    <HttpPost>
    Public Function SystemImport(
        <FromBody> ByVal req As SystemImportRequest
    ) As IActionResult
        Return SystemTransferControllerCore.ImportSystem(session, req, Request.IsHttps)
    End Function

    <Route("systembackups")>
    <HttpGet>
    Public Function SystemBackups() As IActionResult
        ' Listing backups takes only the session. The same holds for reading the transfer-allowed
        ' flag at the systemtransferallowed route, and neither call passes the HTTPS flag.
        Return SystemTransferControllerCore.ListBackups(session)
    End Function

    <Route("systemrestore")>
    <HttpPost>
    Public Function SystemRestore(
        <FromBody> ByVal req As SystemRestoreRequest
    ) As IActionResult
        Return SystemTransferControllerCore.RestoreBackup(session, req, Request.IsHttps)
    End Function

    <Route("systempull")>
    <HttpPost>
    Public Function SystemPull(
        <FromBody> ByVal req As SystemPullRequest
    ) As IActionResult
        Return SystemTransferControllerCore.PullSystem(session, req, Request.IsHttps)
    End Function

    <Route("systemtransferallowed")>
    <HttpGet>
    Public Function SystemTransferAllowed() As IActionResult
        Return SystemTransferControllerCore.GetTransferAllowed(session)
    End Function

    <Route("systemtransferallow")>
    <HttpPost>
    Public Function SystemTransferAllow(
        <FromBody> ByVal req As SystemTransferAllowRequest
    ) As IActionResult
        Return SystemTransferControllerCore.SetTransferAllowed(session, req, Request.IsHttps)
    End Function

#End Region

    <Route("aeopcstatus")>
    <HttpGet>
    Public Function GetAEOPCStatus() As IActionResult
        Return ConfigControllerCore.GetAEOPCStatus(session)
    End Function

    <Route("alarmnotificationstatus")>
    <HttpGet>
    Public Function GetAlarmNotificationStatus() As IActionResult
        Return ConfigControllerCore.GetAlarmNotificationStatus(session)
    End Function

    <Route("recipestatus")>
    <HttpGet>
    Public Function GetRecipeStatus() As IActionResult
        Return ConfigControllerCore.GetRecipeStatus(session)
    End Function

    <Route("configreview")>
    <HttpGet>
    Public Function GetConfigReview() As IActionResult
        Return ConfigControllerCore.GetConfigReview(session)
    End Function

    <Route("dataflow")>
    <HttpGet>
    Public Function GetDataFlow(<FromQuery(Name:="type")> ByVal itemType As String, <FromQuery> ByVal item As String) As IActionResult
        ' The query key "type" is bound to itemType through the FromQuery Name setting, while item
        ' binds under its own name.
        Return ConfigControllerCore.GetDataFlow(session, itemType, item)
    End Function

    <Route("alarmrouting")>
    <HttpGet>
    Public Function GetAlarmRouting(<FromQuery> ByVal item As String) As IActionResult
        Return ConfigControllerCore.GetAlarmRouting(session, item)
    End Function

    <Route("configvalidate")>
    <HttpPost>
    Public Function ValidateProposed(<FromBody> ByVal req As ValidateConfigRequest) As IActionResult
        Return ConfigControllerCore.ValidateProposed(session, req)
    End Function

    <Route("recentchanges")>
    <HttpGet>
    Public Function GetRecentChanges(<FromQuery> ByVal target As String, <FromQuery> Optional ByVal sincehours As Integer = 168) As IActionResult
        ' When sincehours is absent it defaults to 168, which is 7 days × 24 hours, so the core
        ' looks back one week.
        Return ConfigControllerCore.GetRecentChanges(session, target, sincehours)
    End Function

    <Route("lastconfigfile/{configtype}")>
    <HttpGet>
    Public Function LastConfigFile(<FromRoute> ByVal configtype As String) As IActionResult
        ' configtype is taken from the URL path segment, so lastconfigfile/tags gives "tags". No
        ' session or target node is passed to the core.
        Return ConfigControllerCore.GetLastConfigFile(configtype)
    End Function

    <Route("startruntime")>
    <HttpPost>
    Public Function StartRuntime(<FromQuery> Optional ByVal networknode As String = Nothing,
                                 <FromQuery> Optional ByVal ldc As String = Nothing) As IActionResult
        ' Start and stop pass the same session and target node to the core, which decides the
        ' response.
        Return ConfigControllerCore.StartRuntime(session, networknode, ldc)
    End Function

    <Route("stopruntime")>
    <HttpPost>
    Public Function StopRuntime(<FromQuery> Optional ByVal networknode As String = Nothing,
                                <FromQuery> Optional ByVal ldc As String = Nothing) As IActionResult
        Return ConfigControllerCore.StopRuntime(session, networknode, ldc)
    End Function

    <Route("list/{configtype}")>
    <HttpGet>
    Public Function GetList(ByVal configtype As String, <FromQuery> Optional ByVal networknode As String = Nothing,
                            <FromQuery> Optional ByVal ldc As String = Nothing) As IActionResult
        Dim res As String() = ConfigControllerCore.GetList(session, configtype, networknode, ldc)
        ' A Nothing array from the core yields an EmptyResult with no body, while an empty array
        ' is still serialized as [].
        If res Is Nothing Then
            Return New EmptyResult()
        End If
        Return New ObjectResult(res)
    End Function

    <Route("defaultvalues/{configtype}")>
    <HttpGet>
    Public Function GetConfigDefaults(ByVal configtype As String, <FromQuery> Optional ByVal networknode As String = Nothing,
                                      <FromQuery> Optional ByVal ldc As String = Nothing) As IActionResult
        ' Several spellings share a branch, for example "driver" and "drivers", or "recipe" and
        ' "recipes". Any unmatched name falls through to the NotFound result after the Select.
        Select Case configtype
            Case "tags"
                ' Each group-style branch passes the marker "return_defaults" where an item name
                ' would go, together with the target node and ldc.
                Return TagControllerCore.GetTags(session, "", "return_defaults", False, True, networknode, ldc)
            Case "tag"
                ' This branch calls TagsControllerCore, which is a different class from the
                ' TagControllerCore used for "tags". It passes an empty tag name and Nothing for
                ' the three middle arguments.
                Return TagsControllerCore.GetTagProperties(session.Username, session.CryptPassword, "", "return_defaults", False, False, Nothing, Nothing, Nothing, networknode, ldc, False)
            Case "drivers", "driver"
                Return DriverControllerCore.GetDriverInterfaceProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "datalog", "datalogging"
                Return DataLogControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "dataroute"
                Return DataRouteControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "alarmlog", "alarmlogging"
                Return AlarmLogControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "alarmnotification"
                Return AlarmNotificationControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "recipe", "recipes"
                Return RecipesControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "report", "reports"
                ' Reports return 404 explicitly, which is the same result an unknown type gets at
                ' the end of the method.
                Return New NotFoundResult
            Case "security"
                Return SecurityControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "users"
                Return UsersControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "aeopcservers"
                Return AEOPCServersControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
            Case "udpbroadcast"
                ' The UDP broadcast, UDP receive and options cores take a leading True flag and
                ' the whole session, instead of the user name and password.
                Return UDPBroadcastControllerCore.GetUDPBroadcast(True, session, networknode, ldc)
            Case "udpreceive"
                Return UDPReceiveControllerCore.GetUDPReceive(True, session, networknode, ldc)
            Case "options"
                Return OptionsControllerCore.GetOptions(True, session, networknode, ldc)
            Case "ldc"
                Return LDCControllerCore.GetGroupProperties(session.Username, session.CryptPassword, False, "return_defaults", networknode, ldc)
        End Select
        ' This line is reached only when no Case matched configtype.
        Return New NotFoundResult
    End Function

    <Route("csvtags/export")>
    <HttpPost>
    Public Async Function ExportCSVTagsPost(Optional ByVal ref As String = "",
                                            <FromQuery> Optional ByVal networknode As String = Nothing,
                                            <FromQuery> Optional ByVal ldc As String = Nothing,
                                            <FromQuery> Optional ByVal groups As Boolean = False) As Task(Of IActionResult)
        Dim columns As String
        ' Disposing the StreamReader also closes Request.Body, so the body cannot be read again
        ' after this block.
        Using reader As New StreamReader(Request.Body)
            columns = Await reader.ReadToEndAsync()
        End Using

        ' Trim removes surrounding whitespace and newlines from the posted column list. For
        ' example, "Name,Value\n" becomes "Name,Value" before it enters the GET path, so the same
        ' permission checks and plain-text result apply.
        Return ExportCSVTags(ref, If(columns, "").Trim(), networknode, ldc, groups)
    End Function

#Region "Import"

    <Route("csvtags")>
    <HttpPost>
    Public Async Function ImportCSVTags(
        <FromQuery> Optional ByVal networknode As String = Nothing,
        <FromQuery> Optional ByVal ldc As String = Nothing
    ) As Task(Of IActionResult)
        ' The request body stream is handed to the core unread, so parsing the CSV happens there.
        ' Nothing is awaited in this method, so the returned task is already complete.
        Return ConfigControllerCore.ImportCSVTags(session, Request.Body, networknode, ldc, LDCCred())
    End Function

#End Region

End Class
End Namespace
