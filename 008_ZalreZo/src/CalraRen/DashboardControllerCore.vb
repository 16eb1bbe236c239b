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
