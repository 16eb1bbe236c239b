Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.Mvc.Filters
Imports Microsoft.Extensions.Primitives
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Namespace CalraRen
<Route("/OPCREST")>
Public Class JSONPController
    Inherits Controller

    ''' <summary>
    ''' Sets the content type on the response itself, then lets the ObjectResult formatter write the
    ''' data.
    ''' </summary>
    Protected Function GetJSONPResult(ByVal data As Object) As IActionResult
        HttpContext.Response.ContentType = "application/json"
        Return New ObjectResult(data)
    End Function

    ''' <summary>
    ''' Serializes the the data into JSON and encapsulates it within a
    ''' JavaScript function call statement using the parameter name as the name
    ''' of the funcion
    ''' </summary>
    ''' <param name="callback">The name to the JavaScript function that will be called.
    ''' The data will become the parameter to this function.</param>
    ''' <param name="data"></param>
    ''' <returns>A ContentResult that holds the JavaScript statement and JSON data</returns>
    Protected Function GetJSONPResult(ByVal callback As String, ByVal data As Object) As ContentResult
        ' Only a name or dotted name passes, such as "app.onData" or "$cb". Quotes, parentheses
        ' and semicolons fail, so only a name comes before the JSON. A null or rejected callback
        ' gets 400 with an empty body.
        If callback Is Nothing OrElse Not Regex.IsMatch(callback, "^[\p{L}_$][\w$]*(?:\.[\p{L}_$][\w$]*)*$") Then
            Return New ContentResult() _
                With {
                    .ContentType = "application/json",
                    .StatusCode = StatusCodes.Status400BadRequest,
                    .Content = ""}
        End If
        Dim json = JsonConvert.SerializeObject(data)
        ' For callback "app.cb" and data {"a":1}, the body is app.cb({"a":1});
        Dim script = callback & "(" & json & ");"
        Return New ContentResult() _
            With {
                .ContentType = "application/javascript",
                .Content = script}
    End Function


    ''' <summary>
    ''' Runs before every action on this controller, so every response carries these cross-origin
    ''' headers.
    ''' </summary>
    Public Overrides Sub OnActionExecuting(ctx As ActionExecutingContext)
        ctx.HttpContext.Response.Headers.Add("Access-Control-Allow-Origin", New StringValues("*"))
        ctx.HttpContext.Response.Headers.Add("Access-Control-Allow-Methods", New StringValues("*"))
        ctx.HttpContext.Response.Headers.Add("Access-Control-Allow-Headers", New StringValues("*"))

        'Check that the message is sent into the query string and there is a web hmi session
        If ctx.HttpContext.Request.Query.ContainsKey("message") Then
            Dim message As String = CStr(ctx.HttpContext.Request.Query("message"))
            Dim jsonObj As JObject = Nothing
            Try
                ' If the message is not a JSON object, jsonObj stays Nothing and the session check
                ' is skipped.
                jsonObj = JObject.Parse(message)
            Catch e As JsonException
            End Try
            If jsonObj IsNot Nothing Then
                Dim token As String = jsonObj("token")?.Value(Of String)
                ' The check runs only when a token is sent. A token with no matching web session
                ' aborts the action.
                If token IsNot Nothing Then
                    Dim sess As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.Web, True, False)
                    If sess Is Nothing Then
                        Throw New WebHMIAuthorizationException("Web HMI session has expired or is invalid")
                    End If
                End If
            End If
        End If
    End Sub
End Class
End Namespace
