' Serves the bundled web apps under /app/ from a webapps folder beside the executing assembly. A
' request path is normalized by mapping known app aliases to folder names, redirecting a bare app
' name to its trailing-slash form, and sending extensionless uiengine and config paths to their
' index.html. Anything that resolves outside webapps is refused. On a miss, the Referer header can
' trigger one retry under the home or wizard app. FourOhFourResult and HTMLEmbeds build the HTML
' pages for 404 and missing-license answers; this controller does not inherit RESTControllerBase,
' so no session or license filter runs.
Imports System.IO
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.Extensions.Primitives

Namespace CalraRen
    <ApiController>
    Public Class StaticContentController
        Inherits Controller

        ''' <summary>
        ''' Maps the lower-cased first URL segment to its folder under webapps, e.g. "home" is
        ''' served from "webhmi"; the values also decide which single-segment folders may serve an
        ''' index.html.
        ''' </summary>
        Public Shared knownApps As New Dictionary(Of String, String) From {{"home", "webhmi"}, {"wizard", "wizard"}, {"uiengine", "uiengine"}, {"config", "config"}}

        ''' <summary>
        ''' Collapses one level of doubled separators: "a//b" becomes "a/b", but "a///b" becomes
        ''' "a//b" because Replace does not rescan its output.
        ''' </summary>
        Private Function stripDoubleSlash(str As String) As String
            str = str.Replace("//", "/")
            str = str.Replace("\\", "\")
            Return str
        End Function

        ''' <summary>
        ''' Resolves an /app/ path to a file under webapps; on a miss it may call itself once with
        ''' an app prefix taken from the Referer.
        ''' </summary>
        <HttpGet, Route("app/{*content}")>
        Public Function GetStaticContent(content As String) As IActionResult
            Dim requested As String = content
            ' Empty segments are dropped, so "home//x" gives ["home","x"]; null or empty content
            ' gives no parts and a 404.
            Dim parts() As String = If(content, "").Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 0 Then
                Return New FourOhFourResult(HTMLEmbeds.NOTFOUND)
            End If
            If knownApps.ContainsKey(parts(0).ToLower()) Then
                parts(0) = knownApps(parts(0).ToLower())
                ' A bare known alias without a trailing slash gets a permanent redirect built from
                ' the lower-cased original, e.g. "Home" goes to "/app/home/".
                If parts.Length = 1 AndAlso Not content.EndsWith("/") Then
                    Return New RedirectResult("/app/" & content.ToLower() & "/", True)
                End If
            End If
            content = "/" & String.Join("/", parts)
            ' The check uses the mapped path, so any path with a segment starting "/uiengine" gets
            ' a 401 page while UIEngine_License is off.
            If content.Contains("/uiengine") AndAlso Not OASLicense.UIEngine_License Then
                Return New ContentResult() With {.Content = HTMLEmbeds.GetErrorHTML(HTMLEmbeds.MISSINGLICENSE), .StatusCode = 401, .ContentType = "text/html"}
            End If

            ' A single segment serves that folder's index.html only if it is a known folder name,
            ' e.g. "/app/foo" is refused even if webapps/foo/index.html exists.
            If parts.Length = 1 Then
                content &= "/index.html"
                If parts(0).ToLower().Length > 0 AndAlso Not knownApps.ContainsValue(parts(0).ToLower()) Then
                    Return New FourOhFourResult(HTMLEmbeds.NOTFOUND)
                End If
            End If

            Dim response As HttpResponse = HttpContext.Response
            Dim ext As String = Path.GetExtension(content)
            ' Extensionless paths inside uiengine or config fall back to that app's index.html,
            ' e.g. "/app/config/tags" serves /config/index.html; ext is set without a dot, which
            ' the later TrimStart check accepts.
            If String.IsNullOrEmpty(ext) AndAlso Not content.Contains("missinglicense.html") Then
                If content.Contains("/uiengine/") Then
                    content = "/uiengine/index.html"
                    ext = "html"
                ElseIf content.Contains("/config/") Then
                    content = "/config/index.html"
                    ext = "html"
                End If
            End If
            Dim contentType As String = DashboardControllerCore.ResolveContentType(ext)
            ' The webapps folder is found from the assembly's CodeBase URI, unescaped so escaped
            ' characters in the install path become a normal file path.
            Dim codeBase As String = Reflection.Assembly.GetExecutingAssembly().CodeBase
            Dim codeBaseUri As New UriBuilder(codeBase)
            Dim assemblyPath As String = Uri.UnescapeDataString(codeBaseUri.Path)
            Dim subFolder As String = ""
            Dim webappsPath As String = Path.GetDirectoryName(assemblyPath) & CStr(Path.DirectorySeparatorChar) & subFolder & "webapps"
            ' URL slashes become the platform separator before the path is joined and doubled
            ' separators are collapsed.
            content = content.Replace("/", CStr(Path.DirectorySeparatorChar))
            Dim filePath As String = stripDoubleSlash(webappsPath & content)
            ' Fully resolved paths are compared against webapps plus a trailing separator,
            ' ignoring case, so ".." segments that climb out, or a sibling folder such as
            ' "webapps2", get a 404.
            Dim webappsRoot As String = Path.GetFullPath(webappsPath).TrimEnd(Path.DirectorySeparatorChar) & CStr(Path.DirectorySeparatorChar)
            If Not Path.GetFullPath(filePath).StartsWith(webappsRoot, StringComparison.OrdinalIgnoreCase) Then
                Return New FourOhFourResult(HTMLEmbeds.NOTFOUND)
            End If
            ' A file is served only when it exists and ResolveContentType gives a type for its
            ' extension; HTML is never cached, files under an assets folder are cached as
            ' immutable for 31536000 seconds (365 days), and others get no cache header.
            If IO.File.Exists(filePath) AndAlso Not String.IsNullOrEmpty(contentType) Then
                If ext.TrimStart("."c).ToLowerInvariant() = "html" Then
                    response.Headers("Cache-Control") = New StringValues("no-cache, no-store, must-revalidate")
                    response.Headers("Pragma") = New StringValues("no-cache")
                ElseIf content.ToLowerInvariant().Contains(CStr(Path.DirectorySeparatorChar) & "assets" & CStr(Path.DirectorySeparatorChar)) Then
                    response.Headers("Cache-Control") = New StringValues("public, max-age=31536000, immutable")
                End If
                ' FileShare.ReadWrite lets the file be opened while another process is writing it;
                ' FileStreamResult disposes the stream after sending.
                Return New FileStreamResult(IO.File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), contentType)
            End If

            ' When the Referer's last segment is "wizard" or "home", the request is retried under
            ' that app, and referers from the vendor or datatables CSS retry under "home/". The
            ' StartsWith guards end the recursion, because the retried path already carries the
            ' prefix. E.g. Referer ".../app/home" with "css/x.css" retries as "home/css/x.css". A
            ' Referer ending in "/" has an empty last segment and never matches.
            Dim referer As String = CType(HttpContext.Request.Headers("Referer"), String)
            If Not referer Is Nothing Then
                Dim refererParts() As String = referer.Split(New Char() {"/"c})
                If refererParts.Length > 0 Then
                    Dim lastPart As String = refererParts(refererParts.Length - 1)
                    If (lastPart = "wizard" OrElse lastPart = "home") AndAlso Not requested.StartsWith(lastPart & "/", StringComparison.OrdinalIgnoreCase) Then
                        Return GetStaticContent(lastPart & "/" & requested)
                    End If
                    If (referer.Contains("/app/css/vendor.css") OrElse referer.Contains("assets/datatables/css")) AndAlso Not requested.StartsWith("home/", StringComparison.OrdinalIgnoreCase) Then
                        Return GetStaticContent("home/" & requested)
                    End If
                End If
            End If
            Return New FourOhFourResult(HTMLEmbeds.NOTFOUND)
        End Function
    End Class

    ''' <summary>
    ''' HTML 404 result; the parameterless form sends a minimal page, and the other wraps the given
    ''' fragment in the HTMLEmbeds.ERRORHTML shell.
    ''' </summary>
    Friend Class FourOhFourResult
        Inherits ContentResult

        Public Sub New()
            Me.StatusCode = 404
            Me.Content = "<html>404: Not Found</html>"
            Me.ContentType = "text/html"
        End Sub

        Public Sub New(content As String)
            Me.StatusCode = 404
            Me.Content = HTMLEmbeds.GetErrorHTML(content)
            Me.ContentType = "text/html"
        End Sub
    End Class

    ''' <summary>
    ''' ERRORHTML is the shared error page shell, with {{content}} as the message slot and the
    ''' executing assembly's version in the corner, built once when the class is first used.
    ''' </summary>
    Friend Class HTMLEmbeds
        Public Shared ERRORHTML As String = "<!DOCTYPE html>" & vbCrLf &
            "<html>" & vbCrLf &
            "  <head>" & vbCrLf &
            "    <style>" & vbCrLf &
            "      * { box-sizing: border-box; }" & vbCrLf &
            "      html, body { margin: 0; padding: 0; font-size: 18px; font-family: ""Helvetica Neue"", Helvetica, Arial, sans-serif; color: #666; }" & vbCrLf &
            "      h1 { color: #c66; }" & vbCrLf &
            "      .container { width: 100vw; height: 100vh; padding: 40px; display: flex; justify-content: center; align-items: center; }" & vbCrLf &
            "      .message { max-width: 600px; line-height: 1.8em; }" & vbCrLf &
            "      .version { position:fixed;right:0;bottom:0;font-size:12px;padding:10px; }" & vbCrLf &
            "      code { padding: 3px 10px; background-color: #ddd; color: #000; border-radius: 5px; }" & vbCrLf &
            "    </style>" & vbCrLf &
            "  </head>" & vbCrLf &
            "  <body>" & vbCrLf &
            "    <div class=""container"">" & vbCrLf &
            "      <div class=""message"">" & vbCrLf &
            "        {{content}}" & vbCrLf &
            "      </div>" & vbCrLf &
            "    </div>" & vbCrLf &
            "    <div class=""version"">" & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString() & "</div>" & vbCrLf &
            "  </body>" & vbCrLf &
            "</html>"

        ''' <summary>
        ''' Message fragment for the UI engine license page, which GetStaticContent sends with
        ''' status 401.
        ''' </summary>
        Public Shared MISSINGLICENSE As String = "<h1>Missing UIEngine License</h1>" & vbCrLf &
            "        <p><b>The OAS UIEngine requires either a valid purchased license or active demo license.</b></p>" & vbCrLf &
            "        <p>If you have already purchased a license, contact <code>support@vendor.example</code> to assist with correcting the issue.</p>" & vbCrLf &
            "        <p>If you would like to purchase a UIEngine license, contact <code>sales@vendor.example</code> for current pricing options.</p>"

        Public Shared NOTFOUND As String = "<h1>404 : Page Not Found</h1>" & vbCrLf &
            "        <p><b>The requested page is either missing or invalid.</b></p>" & vbCrLf &
            "        <p>Please check the URL to determine that it is correct.</p>"

        ''' <summary>
        ''' Fills the {{content}} slot; null or whitespace-only content leaves an empty message area
        ''' rather than the literal placeholder.
        ''' </summary>
        Public Shared Function GetErrorHTML(content As String) As String
            Dim html As String = ERRORHTML
            If Not String.IsNullOrWhiteSpace(content) Then
                html = html.Replace("{{content}}", content)
            Else
                html = html.Replace("{{content}}", "")
            End If
            Return html
        End Function
    End Class
End Namespace
