' Both a pipeline middleware and an MVC exception filter turn known exception types into HTTP
' status codes and write a JSON body in the form {"status":"ERROR","messages":[text]}, where the
' text is the exception message. For network errors and for unknown exceptions they stop before
' writing any body, so the client gets only the status code. Unknown exceptions are logged in full
' but never shown to the client. License and unauthorized cases are also logged. The filter
' recognises UIEngineLicenseException, but the middleware does not, so there that exception falls
' through to the logged 500 case.
Imports Microsoft.AspNetCore.Http
Imports Newtonsoft.Json

Namespace CalraRen

Public Class RESTExceptionMiddleware
    Private ReadOnly _next As RequestDelegate
    
    Sub New(n As RequestDelegate)
        MyBase.New
        _next = n
    End Sub

    ''' <summary>
    ''' Wraps everything later in the pipeline, so an exception thrown further down is caught here
    ''' instead of reaching the host.
    ''' </summary>
    Async Function Invoke(ctx As HttpContext) As Task
        Try
            Await _next(ctx)
        Catch exn As Exception
            Dim res As HttpResponse = ctx.Response
            ' Set before the branches, so even the 502 and 500 replies that carry no body are
            ' labelled as JSON.
            res.ContentType = "application/json"
            res.StatusCode = 500
            Dim msgstring As String = exn.Message
            ' Matches the exact runtime type by equality, so a subclass of a listed exception
            ' fails every case and becomes a logged 500.
            Select Case exn.GetType()
                Case GetType(RESTAuthorizationException)
                    res.StatusCode = 401
                Case GetType(RESTLicenseException)
                    res.StatusCode = 503
                    ErrorController.LogRESTError("REST API not licensed for this server.", ctx)
                Case GetType(RESTNetworkException)
                    res.StatusCode = 502
                    ' Returns early, so the client gets a 502 status with no body text.
                    Return
                Case GetType(RESTUnauthorizedException)
                    res.StatusCode = 401
                    ErrorController.LogRESTError("Unauthorized", ctx)
                Case GetType(RESTOperationException)
                    res.StatusCode = 400
                Case GetType(WebHMIAuthorizationException)
                    res.StatusCode = 401
                Case Else
                    ' for security reasons we return a response but log the actual error
                    res.StatusCode = 500
                    ErrorController.LogRESTError(exn, ctx)
                    ' Returns with no body, so the exception message stays in the log and is not
                    ' sent to the client.
                    Return
            End Select

            ' JsonConvert.ToString quotes and escapes the message, so a message like bad "id" goes
            ' into the array as "bad \"id\"" and the JSON stays valid.
            msgstring = "{""status"":""ERROR"", ""messages"":[" & JsonConvert.ToString(msgstring) & "]}"
            Dim reply As Byte() = System.Text.Encoding.UTF8.GetBytes(msgstring)
            ' Status and content type are set before this write because headers go out once the
            ' body starts. The call blocks until the bytes are written.
            res.Body.WriteAsync(reply, 0, reply.Length).GetAwaiter().GetResult()
        End Try
    End Function
End Class

Public Class RESTExceptionFilter
    Implements Microsoft.AspNetCore.Mvc.Filters.IExceptionFilter
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Every path sets ExceptionHandled to True, so MVC treats the exception as dealt with and does
    ''' not pass it further up.
    ''' </summary>
    Public Sub OnException(context As Microsoft.AspNetCore.Mvc.Filters.ExceptionContext) Implements Microsoft.AspNetCore.Mvc.Filters.IExceptionFilter.OnException
        Dim res As HttpResponse = context.HttpContext.Response
        res.StatusCode = 500
        Dim msgstring As String = context.Exception.Message
        Select Case context.Exception.GetType()
            Case GetType(RESTAuthorizationException)
                If String.IsNullOrWhiteSpace(msgstring) Then msgstring = context.Exception.Message
                res.StatusCode = 401
            Case GetType(RESTLicenseException)
                res.StatusCode = 503
                ErrorController.LogRESTError("REST API not licensed for this server.", context.HttpContext)
            ' This case exists only in the filter, and it logs through the UIEngine error log
            ' instead of the REST one.
            Case GetType(UIEngineLicenseException)
                res.StatusCode = 503
                ErrorController.LogUIEngineError("UIEngine not licensed for this server.", context.HttpContext)
            Case GetType(RESTNetworkException)
                res.StatusCode = 502
                context.ExceptionHandled = True
                Return
            Case GetType(RESTUnauthorizedException)
                res.StatusCode = 401
                ErrorController.LogRESTError("Unauthorized", context.HttpContext)
            Case GetType(RESTOperationException)
                res.StatusCode = 400
            Case GetType(WebHMIAuthorizationException)
                res.StatusCode = 401
            Case Else
                ' for security reasons we return a response but log the actual error
                res.StatusCode = 500
                ErrorController.LogRESTError(context.Exception, context.HttpContext)
                context.ExceptionHandled = True
                Return
        End Select
        ' Set here, after the early returns, so only the replies that carry a body are labelled as
        ' JSON.
        res.ContentType = "application/json"
        msgstring = "{""status"":""ERROR"", ""messages"":[" & JsonConvert.ToString(msgstring) & "]}"
        Dim reply As Byte() = System.Text.Encoding.UTF8.GetBytes(msgstring)
        res.Body.WriteAsync(reply, 0, reply.Length).GetAwaiter().GetResult()
        context.ExceptionHandled = True

    End Sub
End Class


Public Class RESTOperationException
    Inherits System.ApplicationException
    ''' <summary>
    ''' The caller's text goes to the client verbatim with status 400.
    ''' </summary>
    Sub New(msg As String)
        MyBase.New(msg)
    End Sub
End Class

Public Class RESTAuthorizationException
    Inherits System.ApplicationException
    ''' <summary>
    ''' When no text is passed, this default becomes the message of the 401 reply.
    ''' </summary>
    Public Sub New(Optional message As String = "FENREVEL REST API session has expired or is invalid")
        MyBase.New(message)
    End Sub
End Class

Public Class RESTLicenseException
    Inherits System.ApplicationException
    Public Sub New()
        MyBase.New("FENREVEL REST API license is invalid or expired.")
    End Sub
End Class

Public Class UIEngineLicenseException
    Inherits System.ApplicationException
    Public Sub New()
        MyBase.New("FENREVEL UIEngine license is invalid or expired.")
    End Sub
End Class


Public Class RESTNetworkException
    Inherits System.ApplicationException
    ''' <summary>
    ''' This fixed text never reaches the client, because both handlers return on this type before
    ''' writing a body.
    ''' </summary>
    Public Sub New()
        MyBase.New("Network Error - Service Unreachable")
    End Sub
End Class

Public Class RESTUnauthorizedException
    Inherits System.ApplicationException

    Public Sub New()
        MyBase.New("Unauthorized")
    End Sub
End Class

Public Class WebHMIAuthorizationException
    Inherits System.ApplicationException
    Public Sub New(Optional message As String = "Web HMI session has expired or is invalid")
        MyBase.New(message)
    End Sub
End Class

End Namespace
