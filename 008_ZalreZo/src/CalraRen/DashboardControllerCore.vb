Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.StaticFiles
Imports Newtonsoft.Json.Linq

Namespace CalraRen

''' <summary>
''' The dashboard actions behind DashboardController, DashboardMediaController and the static
''' content route, over the dashboard configuration that UIEngine.ConfigStore keeps. Only the
''' members whose meaning the callers and ConfigStore/ConfigUtils define are here.
''' </summary>
Friend NotInheritable Class DashboardControllerCore

    Private Shared ReadOnly s_ContentTypes As New FileExtensionContentTypeProvider()

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The whole dashboard configuration, or with proj the project of that id, or with proj and
    ''' scr that project's screen (searched through nested screens). Nothing when the project or
    ''' screen is not there. The caller gets a copy; changing it leaves the stored configuration
    ''' alone.
    ''' </summary>
    Friend Shared Function GetDashboardConfig(ByVal session As WebRESTSession, ByVal proj As String, ByVal scr As String) As JObject
        Dim config As JObject = UIEngine.ConfigStore.GetRawConfig(session)
        If String.IsNullOrEmpty(proj) Then Return config
        Dim project As JToken = UIEngine.ConfigUtils.locateProject(config, proj)
        If project Is Nothing Then Return Nothing
        If String.IsNullOrEmpty(scr) Then Return TryCast(project, JObject)
        Return TryCast(UIEngine.ConfigUtils.locateScreen(project, scr), JObject)
    End Function

    ''' <summary>
    ''' Replaces the dashboard configuration with an imported one (DashAdmin only). With
    ''' retainProjects the current projects whose id the import does not hold are kept after the
    ''' imported ones; a project of the same id is replaced by the imported one. An import without
    ''' a projects array is refused.
    ''' </summary>
    Friend Shared Async Function ImportConfig(ByVal session As WebRESTSession, ByVal config As JObject, ByVal retainProjects As Boolean) As Task(Of IActionResult)
        If UIEngine.ConfigSecurity.DashAccessLevel(session) <> UIEngine.ConfigSecurity.DashboardAccessLevel.DashAdmin Then Return New UnauthorizedResult()
        Dim imported As JArray = TryCast(config?("projects"), JArray)
        If imported Is Nothing Then Return New BadRequestObjectResult("The imported configuration has no projects.")

        If retainProjects Then
            Dim ids As New HashSet(Of String)(imported.Select(Function(p) If(p("id")?.Value(Of String)(), "")))
            Dim current As JArray = TryCast(UIEngine.ConfigStore.GetRawConfig(session)("projects"), JArray)
            If current IsNot Nothing Then
                For Each project As JToken In current
                    If Not ids.Contains(If(project("id")?.Value(Of String)(), "")) Then imported.Add(project.DeepClone())
                Next
            End If
        End If

        Await UIEngine.ConfigStore.UpdateDashConfig(session, config)
        Dim result As New Messages.Response With {.status = "OK", .messages = New List(Of String) From {"Config Imported"}, .data = config}
        Return New ObjectResult(result)
    End Function

    ''' <summary>
    ''' The MIME type for a file extension given with or without its dot ("html", ".png"); ""
    ''' for an extension without a known type, which the static content route does not serve.
    ''' </summary>
    Friend Shared Function ResolveContentType(ByVal ext As String) As String
        Dim e As String = If(ext, "").Trim()
        If e = "" Then Return ""
        If Not e.StartsWith(".") Then e = "." & e
        Dim contentType As String = Nothing
        If s_ContentTypes.TryGetContentType("file" & e, contentType) Then Return contentType
        Return ""
    End Function

End Class

End Namespace
