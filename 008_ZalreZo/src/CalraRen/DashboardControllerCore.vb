Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.StaticFiles
Imports Microsoft.AspNetCore.WebUtilities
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
        Return New ObjectResult(New Messages.Response With {.status = "OK", .messages = New List(Of String) From {"Config Imported"}, .data = config})
    End Function

    ''' <summary>
    ''' Applies one change to the dashboard configuration and stores it. The delta names the project
    ''' (proj) and screen (scr, also nested) by id, as the dash/config routes do. Actions:
    ''' project {proj, data} and screen {proj, scr, data} replace or add; deleteProject {proj},
    ''' deleteScreen {proj, scr}; modifyScreenItem {proj, scr, item} merges item into the item of
    ''' its id (or adds it); deleteScreenItem {proj, scr, iid} drops it with its connectors and group
    ''' membership. Writes follow ConfigSecurity.canWrite: a project for DashAdmins, a screen and its
    ''' items for screen editors, else for a group with WRITE in the object's secgroups.
    ''' </summary>
    Friend Shared Async Function UpdateDashboard(ByVal session As WebRESTSession, ByVal delta As JToken, ByVal act As String) As Task(Of IActionResult)
        Dim d As JObject = TryCast(delta, JObject)
        Dim projId As String = d?("proj")?.Value(Of String)()
        Dim scrId As String = d?("scr")?.Value(Of String)()
        If String.IsNullOrEmpty(projId) Then Return New BadRequestObjectResult("No project id (proj).")
        Dim level As UIEngine.ConfigSecurity.DashboardAccessLevel = UIEngine.ConfigSecurity.DashAccessLevel(session)
        Dim isAdmin As Boolean = level = UIEngine.ConfigSecurity.DashboardAccessLevel.DashAdmin
        Dim isEditor As Boolean = level >= UIEngine.ConfigSecurity.DashboardAccessLevel.Access
        Dim group As String = If(session Is Nothing, "", OASSecurity.Securities.GetGroupFromUser(session.Username))
        Dim config As JObject = UIEngine.ConfigStore.GetRawConfig(session)
        Dim project As JToken = UIEngine.ConfigUtils.locateProject(config, projId)
        Dim screen As JToken = If(String.IsNullOrEmpty(scrId), Nothing, UIEngine.ConfigUtils.locateScreen(project, scrId))
        Dim data As JObject = TryCast(d("data"), JObject)
        Select Case act
            Case "project"
                If data Is Nothing Then Return New BadRequestObjectResult("No project content (data).")
                If Not UIEngine.ConfigSecurity.canWrite(project, isAdmin, group) Then Return New UnauthorizedResult()
                data("id") = projId
                Place(config, "projects", project, data)
            Case "deleteProject"
                If project Is Nothing Then Return New NotFoundResult()
                If Not UIEngine.ConfigSecurity.canWrite(project, isAdmin, group) Then Return New UnauthorizedResult()
                project.Remove()
            Case "screen"
                If data Is Nothing OrElse String.IsNullOrEmpty(scrId) Then Return New BadRequestObjectResult("No screen id (scr) or content (data).")
                If project Is Nothing Then Return New NotFoundResult()
                If Not UIEngine.ConfigSecurity.canWrite(If(screen, project), isEditor, group) Then Return New UnauthorizedResult()
                data("id") = scrId
                Place(project, "screens", screen, data)
            Case "deleteScreen", "modifyScreenItem", "deleteScreenItem"
                If screen Is Nothing Then Return New NotFoundResult()
                If Not UIEngine.ConfigSecurity.canWrite(screen, isEditor, group) Then Return New UnauthorizedResult()
                If act = "deleteScreen" Then
                    screen.Remove()
                ElseIf act = "modifyScreenItem" Then
                    data = TryCast(d("item"), JObject)
                    Dim iid As String = data?("id")?.Value(Of String)()
                    If String.IsNullOrEmpty(iid) Then Return New BadRequestObjectResult("No screen item with an id (item).")
                    Dim old As JToken = TryCast(screen("items"), JArray)?.FirstOrDefault(Function(i) i("id")?.Value(Of String)() = iid)
                    If old Is Nothing Then Place(screen, "items", Nothing, data) Else UIEngine.ConfigMods.modifyScreenItem(old, data)
                Else
                    Dim iid As String = d("iid")?.Value(Of String)()
                    If String.IsNullOrEmpty(iid) Then Return New BadRequestObjectResult("No screen item id (iid).")
                    If TypeOf screen("items") IsNot JArray Then Return New NotFoundResult()
                    UIEngine.ConfigMods.DeleteScreenItem(screen, iid)
                End If
            Case Else
                Return New BadRequestObjectResult("Unknown dashboard action: " & act)
        End Select
        Await UIEngine.ConfigStore.UpdateDashConfig(session, config)
        Return New ObjectResult(New Messages.Response With {.status = "OK", .messages = New List(Of String) From {"Dashboard Updated"}, .data = If(data, d)})
    End Function

    ''' <summary>old replaced by data, or without old data added to the array parent(key), made when missing.</summary>
    Private Shared Sub Place(ByVal parent As JToken, ByVal key As String, ByVal old As JToken, ByVal data As JObject)
        If old IsNot Nothing Then
            old.Replace(data)
        Else
            If TypeOf parent(key) IsNot JArray Then parent(key) = New JArray()
            CType(parent(key), JArray).Add(data)
        End If
    End Sub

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

    ''' <summary>The media library: the folder dash/media under the engine's ConfigFiles folder.</summary>
    Private Shared Function MediaRoot() As String
        Dim root As String = Path.GetFullPath(Path.Combine(OASSystem.configFilesDir, "dash", "media"))
        Directory.CreateDirectory(root)
        Return root
    End Function

    ''' <summary>The full path of a path relative to the library (blank: the library), Nothing outside it.</summary>
    Private Shared Function MediaPath(ByVal rel As String) As String
        Dim root As String = MediaRoot()
        Dim full As String = Path.GetFullPath(Path.Combine(root, If(rel, "").Replace("\"c, "/"c).TrimStart("/"c)))
        If full = root OrElse full.StartsWith(root & Path.DirectorySeparatorChar, StringComparison.Ordinal) Then Return full
        Return Nothing
    End Function

    Private Shared Function MediaError(ByVal message As String) As Messages.Response
        Return New Messages.Response With {.status = "ERROR", .messages = New List(Of String) From {message}}
    End Function

    ''' <summary>Lists a library folder (blank path: the top) for users with dashboard access.</summary>
    Friend Shared Function GetMedia(ByVal session As WebRESTSession, ByVal path As String) As Object
        If Not UIEngine.ConfigSecurity.HasDashAccess(session) Then Return MediaError("Unauthorized")
        Dim folder As String = MediaPath(path)
        If folder Is Nothing OrElse Not Directory.Exists(folder) Then Return MediaError("Media folder not found: " & path)
        Dim root As String = MediaRoot()
        Dim entries = New DirectoryInfo(folder).GetFileSystemInfos().Select(Function(f) New With {
            .name = f.Name, .path = IO.Path.GetRelativePath(root, f.FullName).Replace("\"c, "/"c),
            .folder = TypeOf f Is DirectoryInfo, .type = ResolveContentType(f.Extension),
            .size = If(TypeOf f Is FileInfo, CType(f, FileInfo).Length, 0L), .modified = f.LastWriteTimeUtc}).ToList()
        Return New Messages.Response With {.status = "OK", .data = entries}
    End Function

    ''' <summary>
    ''' Opens a media file, its MIME type in mime. Open to all, like the dashboard config read
    ''' (RESTControllerBase.openOperations). Nothing when missing, or of unknown type unless download.
    ''' </summary>
    Friend Shared Function GetMediaFile(ByVal session As WebRESTSession, ByVal path As String, ByRef mime As String, ByVal download As Boolean) As Stream
        Dim file As String = MediaPath(path)
        If file Is Nothing OrElse Not IO.File.Exists(file) Then Return Nothing
        mime = If(download, "application/octet-stream", ResolveContentType(IO.Path.GetExtension(file)))
        If mime = "" Then Return Nothing
        Return IO.File.Open(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
    End Function

    ''' <summary>
    ''' Changes the library (screen editors and DashAdmins): {"action":"delete","path":p} removes a
    ''' file or folder, {"action":"rename","path":p,"to":q} moves one, {"action":"folder","path":p}
    ''' makes a folder. Any other action is a BadRequest.
    ''' </summary>
    Friend Shared Function UpdateMedia(ByVal session As WebRESTSession, ByVal body As JToken) As IActionResult
        If UIEngine.ConfigSecurity.DashAccessLevel(session) < UIEngine.ConfigSecurity.DashboardAccessLevel.Access Then Return New UnauthorizedResult()
        Dim d As JObject = TryCast(body, JObject)
        Dim root As String = MediaRoot()
        Dim target As String = MediaPath(d?("path")?.Value(Of String)())
        If target Is Nothing OrElse target = root Then Return New BadRequestObjectResult("No media path inside the library (path).")
        Dim action As String = d("action")?.Value(Of String)()
        Dim isFile As Boolean = IO.File.Exists(target)
        If (action = "delete" OrElse action = "rename") AndAlso Not isFile AndAlso Not Directory.Exists(target) Then Return New NotFoundResult()
        Select Case action
            Case "delete"
                If isFile Then IO.File.Delete(target) Else Directory.Delete(target, True)
            Case "rename"
                Dim dest As String = MediaPath(d("to")?.Value(Of String)())
                If dest Is Nothing OrElse dest = root Then Return New BadRequestObjectResult("No new media path inside the library (to).")
                If isFile Then IO.File.Move(target, dest) Else Directory.Move(target, dest)
            Case "folder"
                Directory.CreateDirectory(target)
            Case Else
                Return New BadRequestObjectResult("Unknown media action: " & action)
        End Select
        Return New ObjectResult(New Messages.Response With {.status = "OK", .messages = New List(Of String) From {"Media Updated"}})
    End Function

    ''' <summary>
    ''' Saves the files of a multipart body (boundary from its first line) into the library (screen
    ''' editors and DashAdmins), replacing same-named files; a form field "path" before them names
    ''' the folder. data holds the saved files' library paths.
    ''' </summary>
    Friend Shared Function UploadMedia(ByVal session As WebRESTSession, ByVal body As Stream) As Object
        If UIEngine.ConfigSecurity.DashAccessLevel(session) < UIEngine.ConfigSecurity.DashboardAccessLevel.Access Then Return MediaError("Unauthorized")
        Dim buffer As New MemoryStream()
        body.CopyTo(buffer)
        buffer.Position = 0
        Dim firstLine As String
        Using lineReader As New StreamReader(buffer, System.Text.Encoding.UTF8, False, 1024, True)
            firstLine = If(lineReader.ReadLine(), "").Trim()
        End Using
        If Not firstLine.StartsWith("--") OrElse firstLine.Length < 3 Then Return MediaError("The body is not multipart form data.")
        buffer.Position = 0
        Dim reader As New MultipartReader(firstLine.Substring(2), buffer)
        Dim folder As String = ""
        Dim saved As New List(Of String)
        Dim section As MultipartSection = reader.ReadNextSectionAsync().GetAwaiter().GetResult()
        Do While section IsNot Nothing
            Dim fileSection As FileMultipartSection = section.AsFileSection()
            Dim formSection As FormMultipartSection = If(fileSection Is Nothing, section.AsFormDataSection(), Nothing)
            If formSection IsNot Nothing AndAlso formSection.Name = "path" Then
                folder = formSection.GetValueAsync().GetAwaiter().GetResult()
            ElseIf fileSection IsNot Nothing Then
                Dim name As String = Path.GetFileName(If(fileSection.FileName, "").Replace("\"c, "/"c))
                Dim dest As String = MediaPath(If(folder, "").TrimEnd("/"c, "\"c) & "/" & name)
                If name = "" OrElse dest Is Nothing Then Return MediaError("Not a file name inside the library: " & fileSection.FileName)
                Directory.CreateDirectory(Path.GetDirectoryName(dest))
                Using fs As FileStream = IO.File.Create(dest)
                    fileSection.FileStream.CopyTo(fs)
                End Using
                saved.Add(Path.GetRelativePath(MediaRoot(), dest).Replace("\"c, "/"c))
            End If
            section = reader.ReadNextSectionAsync().GetAwaiter().GetResult()
        Loop
        Return New Messages.Response With {.status = "OK", .messages = New List(Of String) From {saved.Count & " file(s) uploaded"}, .data = saved}
    End Function

End Class

End Namespace
