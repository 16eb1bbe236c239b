' Base controller for the REST endpoints under /ZALTAREN/v2, whose action filter runs before and
' after each action. Before the action it logs the request body when transaction logging is on,
' adds permissive CORS headers, records the caller's IP for auditing, resolves the session from
' the token header, and enforces UI engine licensing, REST licensing and credentials. Derived
' controllers then read the protected session field and pass it to their core classes. For a
' usable session it stores LDC credential state in RESTServiceModule.LDCRequest and in
' HttpContext.Items. After the action, OnActionExecuted reads the HttpContext copy to turn a
' rejected LDC credential into a 401, then clears the audit context and LDCRequest.
Imports System.Text
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports Microsoft.AspNetCore.Mvc.Controllers
Imports Microsoft.AspNetCore.Mvc.Filters
Imports ZalreZo.CalraRen.Messages
Imports Microsoft.Extensions.Primitives
Imports BrilaRel

Namespace CalraRen
    <Route("/ZALTAREN/v2")>
    Public MustInherit Class RESTControllerBase
        Inherits Controller

        ''' <summary>
        ''' Raw appid header, set in OnActionExecuting before GetSession runs, because GetSession
        ''' reads this field to detect the public uiengine login.
        ''' </summary>
        Protected appId As String
        ''' <summary>
        ''' Session for this request, or Nothing; OnActionExecuting sets it to Nothing when no
        ''' usable session exists but the operation is open, so open actions run without one.
        ''' </summary>
        Protected session As WebRESTSession

        ' HttpContext.Items slot the filter stores the LDC request state in,
        ' so OnActionExecuted can read it back.
        Private Const LDCStateKey As String = "oas.ldc"

        ''' <summary>
        ''' Controllers exempt from the REST license check, matched by runtime class name; the
        ''' credential check below still applies to them.
        ''' </summary>
        Shared openControllers() As String = {"AuthController", "AdminBootstrapController", "ConfigAppController", "ConfigController", "ConfigCSVDriversController", "StaticContentController", "TagController", "TagsController", "TagGroupController", "ErrorController", "CustomObjectController", "DriverController", "DataLogController", "SecurityController", "UsersController", "AlarmLogController", "AlarmNotificationController", "RecipesController", "ReportsController", "OptionsController", "LDCController", "AEOPCServersController", "UDPBroadcastController", "UDPReceiveController", "DashboardMediaController", "QuoteController", "MCPController", "ObixBrowseController"}
        ''' <summary>
        ''' Action names that may run without a usable session; matched on the action name alone, so
        ''' the name is open on whichever controller declares it.
        ''' </summary>
        Shared openOperations() As String = {"GetDashboardConfig", "GetMediaFile", "GetStatus", "BootstrapStatus", "CreateAdmin"}

        ''' <summary>
        ''' Reads the named header as Base64 and decodes the bytes as UTF-8, e.g. "YWJj" gives
        ''' "abc"; a missing or empty header, or one that is not valid Base64, gives "" instead of
        ''' an error.
        ''' </summary>
        Protected Function HeaderB64(name As String) As String
            Try
                Dim value As String = HttpContext.Request.Headers(name).ToString()
                If String.IsNullOrEmpty(value) Then Return ""
                Return Encoding.UTF8.GetString(Convert.FromBase64String(value))
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' A route value with its %2F turned into "/". Routing has already decoded every other
        ''' escape, so nothing is decoded twice and a "+" stays a plus sign.
        ''' </summary>
        Protected Shared Function RouteValue(value As String) As String
            ' Both letter cases of the escape are replaced, so "a%2fb" and "a%2Fb" both give
            ' "a/b".
            Return value.Replace("%2F", "/").Replace("%2f", "/")
        End Function

        ''' <summary>
        ''' Encrypts the plain password with ClassSecurities.PasswordEncryptionKey and combines the
        ''' result with the user name through ABFunctions.ComputeABAsString, giving the credential
        ''' string used for remote-station LDC calls.
        ''' </summary>
        Protected Shared Function RemoteCred(user As String, plainPass As String) As String
            Dim enc As New ClassSecEncrypt(ClassSecurities.PasswordEncryptionKey)
            Return ABFunctions.ComputeABAsString(user, enc.EncryptData(plainPass))
        End Function

        ''' <summary>
        ''' Picks the LDC credential: the remote-station credential when either x-remote-user or
        ''' x-remote-pass decodes to a non-empty value (the other counts as ""), otherwise the
        ''' session's encrypted password, which needs session to be set.
        ''' </summary>
        Protected Function LDCCred() As String
            Dim user As String = HeaderB64("x-remote-user")
            Dim pass As String = HeaderB64("x-remote-pass")
            If user <> "" OrElse pass <> "" Then
                Return RemoteCred(user, pass)
            End If
            Return session.CryptPassword
        End Function

        Public Overrides Sub OnActionExecuting(ctx As ActionExecutingContext)
            ' The body is logged only when its stream can seek; it is rewound first so the whole
            ' body is read wherever earlier reading left the position, and any failure is
            ' swallowed so logging never stops the request.
            If (OASLogs.m_LogTransactionsRESTAPI) Then
                Try
                    Dim stream As System.IO.Stream = HttpContext.Request.Body
                    If stream.CanRead AndAlso stream.CanSeek Then
                        stream.Seek(0, IO.SeekOrigin.Begin)
                        Dim requestBody As String = New IO.StreamReader(stream).ReadToEnd()
                        If Not String.IsNullOrWhiteSpace(requestBody) Then
                            OASLogs.LogTransaction("REST REQUEST:" & Environment.NewLine & requestBody)
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If

            ' Every response that reaches this filter allows any origin, method and header.
            ctx.HttpContext.Response.Headers.Add("Access-Control-Allow-Origin", New StringValues("*"))
            ctx.HttpContext.Response.Headers.Add("Access-Control-Allow-Methods", New StringValues("*"))
            ctx.HttpContext.Response.Headers.Add("Access-Control-Allow-Headers", New StringValues("*"))

            appId = ctx.HttpContext.Request.Headers("appid")

            ' Audit context: attribute audit entries written during this REST request
            ' to the caller's source IP. A failure here must never abort a request.
            Try
                Dim ip As String = ""
                Dim raddr As System.Net.IPAddress = ctx.HttpContext?.Connection?.RemoteIpAddress
                If Not raddr Is Nothing Then ip = raddr.ToString()
                ' The second argument is True only for requests from the "oas-webconfig" app.
                OASConfig.AuditContext.SetRest(ip, appId = "oas-webconfig")
            Catch
            End Try

            Dim uiengine As Boolean = (appId = "oas-uiengine")

            ' GetType returns the runtime class, so a derived controller is matched by its own
            ' name and not by the base class name.
            Dim controllerName As String = Me.GetType().Name
            ' Checked before any session lookup, so a dashboard request without the UI engine
            ' license fails with UIEngineLicenseException even when it has no credentials.
            If controllerName = "DashboardController" OrElse controllerName = "DashboardMediaController" Then
                If Not OASLicense.UIEngine_License Then
                    Throw New UIEngineLicenseException()
                End If
            End If

            Dim dirPath As String = CType(HttpContext.Request.Path, String)

            ' AuthController skips the session lookup, so for it session stays unset and
            ' isAuthorized stays False.
            Dim isAuth As Boolean = Me.GetType() Is GetType(AuthController)
            Dim isAuthorized As Boolean = False
            If Not isAuth Then
                session = GetSession(Me)
                ' isAuthorized is True exactly when there is no usable session: GetSession
                ' returned Nothing or a session whose Valid is False.
                isAuthorized = session Is Nothing OrElse Not session.Valid
            End If

            ' LDC credential selection: store the session credential and the optional
            ' remote-station credential for LDC requests made while this REST request
            ' executes. Cleared otherwise so no stale state leaks across pooled threads.
            RESTServiceModule.LDCRequest.Value = Nothing
            ' Only a usable session gets LDC state; a non-empty appid header replaces the
            ' session's AppId, and an empty one leaves it as stored.
            If Not isAuthorized AndAlso Not session Is Nothing Then
                If Not String.IsNullOrEmpty(appId) Then
                    session.AppId = appId
                End If
                ' The remote credential is added with the same rule as LDCCred: either decoded
                ' header being non-empty is enough.
                Dim ldcState As New RESTServiceModule.LDCRequestState() With {.SessionCred = session.CryptPassword}
                Dim remoteUser As String = HeaderB64("x-remote-user")
                Dim remotePass As String = HeaderB64("x-remote-pass")
                If remoteUser <> "" OrElse remotePass <> "" Then
                    ldcState.RemoteCred = RemoteCred(remoteUser, remotePass)
                End If
                RESTServiceModule.LDCRequest.Value = ldcState
                ' Mirror onto HttpContext so OnActionExecuted can read it.
                Me.HttpContext.Items(LDCStateKey) = ldcState
            End If

            ' WebConfig-issued tokens bypass the REST license check here.
            Dim isConfigApp As Boolean = (Not session Is Nothing AndAlso session.Valid AndAlso session.FromConfigApp)
            ' The REST license is needed only when every condition holds: not the uiengine app,
            ' not a WebConfig session, controller not in openControllers, and a usable session
            ' present. A request without a session skips this and meets the credential check
            ' below. E.g. a valid non-config session calling TagController passes without
            ' REST_License, while the same call to SnowflakeController throws
            ' RESTLicenseException.
            If Not uiengine AndAlso Not isConfigApp AndAlso Not openControllers.Contains(controllerName) AndAlso Not OASLicense.REST_License AndAlso Not isAuthorized Then
                Throw New RESTLicenseException()
            End If

            ' Without a usable session the request goes on only for DashboardController or an
            ' action in openOperations, with session cleared; otherwise RESTAuthorizationException
            ' names controller, action, appid ("(none)" when empty) and path.
            If Not isAuth AndAlso (isAuthorized) Then
                session = Nothing
                Dim opName As String = CType(ctx.ActionDescriptor, ControllerActionDescriptor).ActionName
                ' Allowed cases fall through the empty Then branch, and the action runs with
                ' session Nothing.
                If Me.GetType() Is GetType(DashboardController) OrElse openOperations.Contains(opName) Then
                Else
                    Throw New RESTAuthorizationException(String.Format("Missing credentials in operation request header. [{0}.{1} appid={2} path={3}]", controllerName, opName, If(String.IsNullOrEmpty(appId), "(none)", appId), dirPath))
                End If
            Else
                ' AuthController requests also land in this branch with session Nothing, hence the
                ' null check; usage is recorded only for REST-type sessions, a missing token is
                ' passed as "", and failures are ignored.
                Try
                    If Not session Is Nothing AndAlso session.SessionType = WebRESTSessionType.REST Then UsageLedger.RecordSessionTransport(If(session.Token, ""), SessionTransport.REST)
                Catch
                End Try
            End If
        End Sub

        Public Overrides Sub OnActionExecuted(ctx As ActionExecutedContext)
            ' Audit context is per-request; clear it so a pooled REST thread carries no
            ' stale attribution into the next request.
            Try
                OASConfig.AuditContext.Clear()
            Catch
            End Try
            ' The LDC credential was rejected: answer with HTTP 401 and
            ' X-OAS-LDC-Auth: rejected, and mark the exception as handled.
            Dim ldcState As RESTServiceModule.LDCRequestState = TryCast(Me.HttpContext.Items(LDCStateKey), RESTServiceModule.LDCRequestState)
            ' Only requests that stored LDC state before the action can reach this; the 401 body
            ' has status "ERROR" and the reject message as its single entry, and it replaces any
            ' result or exception the action produced.
            If Not ldcState Is Nothing AndAlso ldcState.Rejected Then
                Me.HttpContext.Response.Headers("X-OAS-LDC-Auth") = New StringValues("rejected")
                ctx.Result = New ObjectResult(New With {.status = "ERROR", .messages = New String() {ldcState.RejectMessage}}) With {.StatusCode = 401}
                ctx.ExceptionHandled = True
            End If
            ' Cleared after the rejection check on every request, including those that never set
            ' LDC state.
            RESTServiceModule.LDCRequest.Value = Nothing
            MyBase.OnActionExecuted(ctx)
        End Sub

        ''' <summary>
        ''' Fetches the REST session for the token header; when the appId field is "oas-uiengine"
        ''' and the token is "public", the lookup uses the public flag and the session is forced
        ''' Valid. Any exception, including one from forcing Valid on a missing session, returns
        ''' Nothing, which OnActionExecuting treats as no session.
        ''' </summary>
        Friend Shared Function GetSession(c As RESTControllerBase) As WebRESTSession
            Dim ctx As HttpContext = c.HttpContext
            Dim dirPath As String = CType(ctx.Request.Path, String)

            Try
                Dim appId As String = CType(ctx.Request.Headers("appid"), String)
                Dim clientId As String = CType(ctx.Request.Headers("clientid"), String)
                Dim token As String = CType(ctx.Request.Headers("token"), String)
                ' Public WebHMI login: the uiengine app with the public token gets a valid session.
                Dim pub As Boolean = c.appId = "oas-uiengine" AndAlso token = "public"
                Dim session As WebRESTSession = WebRESTSession.GetSession(token, WebRESTSessionType.REST, pub, False)
                If pub Then session.Valid = True
                Return session

            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Thin HTTP wrappers for secure-communication status, configuration and self-tests; each
    ''' passes the filter-resolved session to SecureCommsControllerCore, and SetUdpConfig and
    ''' RequireSecureAll also pass whether the request arrived over HTTPS.
    ''' </summary>
    Public Class SecureCommsController
        Inherits RESTControllerBase

        '
        ' Secure communications: thin HTTP wrappers around SecureCommsControllerCore.
        '

        <Route("securecomms/status"), HttpGet>
        Public Function Status() As IActionResult
            Return SecureCommsControllerCore.Status(session)
        End Function

        <Route("securecomms/config"), HttpGet>
        Public Function GetConfig() As IActionResult
            Return SecureCommsControllerCore.GetConfig(session)
        End Function

        <Route("securecomms/udpconfig"), HttpGet>
        Public Function GetUdpConfig() As IActionResult
            Return SecureCommsControllerCore.GetUdpConfig(session)
        End Function

        <Route("securecomms/udpconfig"), HttpPost>
        Public Function SetUdpConfig(<FromBody> req As SecureUdpConfigRequest) As IActionResult
            Return SecureCommsControllerCore.SetUdpConfig(session, req, Me.Request.IsHttps)
        End Function

        <Route("securecomms/udpselftest"), HttpPost>
        Public Function UdpSelfTest() As IActionResult
            Return SecureCommsControllerCore.UdpSelfTest(session)
        End Function

        ''' <summary>
        ''' clientcert is True when the query string omits it.
        ''' </summary>
        <Route("securecomms/binaryselftest"), HttpPost>
        Public Function BinarySelfTest(<FromQuery> Optional clientcert As Boolean = True) As IActionResult
            Return SecureCommsControllerCore.BinarySelfTest(session, clientcert)
        End Function

        <Route("securecomms/requiresecureall"), HttpPost>
        Public Function RequireSecureAll() As IActionResult
            Return SecureCommsControllerCore.RequireSecureAll(session, Me.Request.IsHttps)
        End Function

        <Route("securecomms/allowplaintextall"), HttpPost>
        Public Function AllowPlaintextAll() As IActionResult
            Return SecureCommsControllerCore.AllowPlaintextAll(session)
        End Function

    End Class

    ''' <summary>
    ''' Request body for POST securecomms/udpconfig, handed to
    ''' SecureCommsControllerCore.SetUdpConfig.
    ''' </summary>
    Public Class SecureUdpConfigRequest
        Public Property enabled As Boolean
        Public Property passphrase As String
    End Class
End Namespace
