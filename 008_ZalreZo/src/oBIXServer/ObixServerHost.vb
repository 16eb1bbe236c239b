Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Features
Imports Microsoft.AspNetCore.Server.Kestrel.Core
Imports Microsoft.AspNetCore.Server.Kestrel.Https
Imports Microsoft.Extensions.Logging

Namespace oBIXServer

    ''' <summary>
    ''' Hosts the oBIX Server on Kestrel. Each configured port gets its own
    ''' <see cref="WebApplication"/>, bound to exactly one port, with its own
    ''' pipeline. The HTTP port serves plaintext HTTP/1.1. The HTTPS port adds TLS.
    ''' TLS uses the node certificate, or the configured oBIX certificate file in
    ''' place of it (see <see cref="ChooseCertificate"/>).
    ''' </summary>
    Friend NotInheritable Class ObixServerHost

        ''' <summary>
        ''' Largest request body Kestrel accepts. A larger request gets 413.
        ''' </summary>
        Friend Const MaxRequestBodyBytes As Long = 4L * 1024L * 1024L ' 4 Megabytes

        ''' <summary>
        ''' Longest request line Kestrel accepts, in bytes.
        ''' </summary>
        Friend Const MaxRequestLineBytes As Integer = 8 * 1024 ' 8 KB

        ''' <summary>
        ''' TLS versions the HTTPS port accepts: TLS 1.2 and 1.3 only. The machine
        ''' default is whatever the OS policy allows, so Kestrel sets it explicitly.
        ''' </summary>
        Friend Const ServedTlsProtocols As SslProtocols = SslProtocols.Tls12 Or SslProtocols.Tls13

        ''' <summary>
        ''' Log area used by oBIX server messages.
        ''' </summary>
        Private Const LogArea As String = "Service"

        ''' <summary>
        ''' Log group used by oBIX server messages.
        ''' </summary>
        Private Const LogGroup As String = "oBIX Server"

        ''' <summary>
        ''' Lock for the running state.
        ''' </summary>
        Private Shared ReadOnly _gate As New Object

        ''' <summary>
        ''' The running <see cref="WebApplication"/> instances. Empty when the
        ''' server is stopped or has no port configured.
        ''' </summary>
        Private Shared ReadOnly _hosts As New List(Of WebApplication)

        ''' <summary>
        ''' Certificates loaded from the Certificate File for the running hosts.
        ''' They are disposed once those hosts have stopped.
        ''' </summary>
        Private Shared ReadOnly _fileCerts As New List(Of X509Certificate2)

        ''' <summary>
        ''' How often the watch sweep wakes to find expired leases.
        ''' </summary>
        Friend Shared ReadOnly SweepPeriod As TimeSpan = TimeSpan.FromSeconds(5)

        ''' <summary>
        ''' 1 while <see cref="Restart"/> is running, 0 otherwise.
        ''' </summary>
        Private Shared _restarting As Integer = 0

        ''' <summary>
        ''' The watch sweep timer, Nothing while no port is served.
        ''' </summary>
        Private Shared _sweep As Threading.Timer

        ''' <summary>
        ''' Handles an oBIX HTTP request. <see cref="ObixServerHandler.HandleHttpAsync"/>
        ''' by default.
        ''' </summary>
        Friend Shared Property RequestHandler As Func(Of HttpContext, Task) = AddressOf ObixServerHandler.HandleHttpAsync

        ''' <summary>
        ''' Handles a WebSocket upgrade. <see cref="ObixServerWsSession.UpgradeAsync"/>
        ''' by default.
        ''' </summary>
        Friend Shared Property UpgradeHandler As Func(Of HttpContext, Task) = AddressOf ObixServerWsSession.UpgradeAsync

        ''' <summary>
        ''' No instance state. All state lives in the shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The endpoint plan. One <see cref="ObixServerListener"/> per port, the
        ''' HTTP one first. Empty when the server is disabled. Reads plain
        ''' settings and allocates no socket, so it is safe to run in a test.
        ''' </summary>
        ''' <param name="enable">oBIXServerEnable.</param>
        ''' <param name="httpPort">oBIXServerPortNumber (plaintext HTTP), 0 disables
        ''' it.</param>
        ''' <param name="httpsPort">oBIXServerSSLPortNumber (TLS), 0 disables it.</param>
        Friend Shared Function ListenPlan(enable As Boolean, httpPort As Integer, httpsPort As Integer) As List(Of ObixServerListener)
            Dim plan As New List(Of ObixServerListener)()
            ' A disabled server gets an empty plan whatever the ports are, so Start returns
            ' without binding anything.
            If enable = False Then Return plan
            ' A port outside 1 to 65535, including 0 and negatives, is left out of the plan with
            ' no message.
            If httpPort > 0 AndAlso httpPort <= 65535 Then plan.Add(New ObixServerListener(httpPort, False))
            ' An HTTPS port equal to the HTTP port is dropped, so one port never gets two
            ' listeners. With both set to 8080, only the plain HTTP listener is planned.
            If httpsPort > 0 AndAlso httpsPort <= 65535 AndAlso httpsPort <> httpPort Then plan.Add(New ObixServerListener(httpsPort, True))
            Return plan
        End Function

        ''' <summary>
        ''' The plain-HTTP plan's one-line security warning, or "" for an all-TLS
        ''' plan. Plain HTTP is unencrypted, so HTTP Basic credentials sent to its
        ''' port can be read on the wire. The warning is written to the log when
        ''' the server starts.
        ''' </summary>
        Friend Shared Function PlainHttpWarning(plan As IEnumerable(Of ObixServerListener)) As String
            For Each state In plan
                ' The warning names only the first plain listener. ListenPlan adds at most one.
                If state.Https = False Then
                    Return "oBIX Server HTTP port " & state.Port.ToString() & " is not encrypted, so " &
                           "HTTP Basic credentials sent to it can be read on the network. Use the " &
                           "HTTPS port, or set the HTTP port to 0."
                End If
            Next state
            Return ""
        End Function

        ''' <summary>
        ''' True when path falls under an oBIX endpoint - /obix or /obix10.
        ''' </summary>
        Friend Shared Function IsObixPath(path As String) As Boolean
            If String.IsNullOrEmpty(path) Then Return False
            For Each ep As String In New String() {"/obix", "/obix10"}
                ' An exact match, ignoring case, so "/OBIX" counts.
                If path.Length = ep.Length AndAlso String.Equals(path, ep, StringComparison.OrdinalIgnoreCase) Then Return True
                ' The endpoint must be followed by "/", so "/obix/x" matches and "/obixfoo" does
                ' not. "/obix10" fails the "/obix" test here because the next character is "1",
                ' then matches "/obix10" exactly.
                If path.Length > ep.Length AndAlso path.StartsWith(ep, StringComparison.OrdinalIgnoreCase) AndAlso path(ep.Length) = "/"c Then Return True
            Next ep
            Return False
        End Function

        ''' <summary>
        ''' Chooses the certificate an HTTPS listener serves. A Certificate File
        ''' wins. A missing file or one that won't read with the password is a
        ''' problem, never a silent fallback to the node certificate. With no
        ''' file set the listener uses the node certificate. Parameterized, with the
        ''' node certificate passed as a callback, so the resolution runs in a test
        ''' run without the running service. The password travels in the X509 load
        ''' only and never into the problem text.
        ''' </summary>
        Friend Shared Function ChooseCertificate(certFile As String,
                                                 certPassword As String,
                                                 nodeCertificate As Func(Of X509Certificate2)) As ObixServerCertChoice
            ' Nothing and a whitespace-only setting both mean no file is set.
            Dim filePath As String = If(certFile, "").Trim()
            If filePath.Length = 0 Then
                ' No file is set, so the node certificate serves this HTTPS port.
                Dim cert As X509Certificate2 = Nothing
                Dim reason As String = ""
                Try
                    ' A throwing callback is treated like a missing certificate, with its message
                    ' added to the problem.
                    cert = nodeCertificate.Invoke()
                Catch ex As Exception
                    reason = ": " & ex.Message
                End Try
                If cert Is Nothing Then Return New ObixServerCertChoice(Nothing, False, "oBIX Server has no node certificate for its HTTPS port" & reason)
                If cert.HasPrivateKey = False Then Return New ObixServerCertChoice(Nothing, False, "oBIX Server's node certificate has no private key, so its HTTPS port can't use it")
                Return New ObixServerCertChoice(cert, False, "")
            End If

            ' A set but missing file is a problem. The node certificate is not tried.
            If File.Exists(filePath) = False Then
                Return New ObixServerCertChoice(Nothing, True, "oBIX Server Certificate File " & filePath & " was not found")
            End If

            Dim loadedCert As X509Certificate2
            Try
                ' A Nothing password is passed as "".
                loadedCert = New X509Certificate2(filePath, If(certPassword, ""), X509KeyStorageFlags.DefaultKeySet)
            Catch ex As CryptographicException
                Return New ObixServerCertChoice(Nothing, True, "oBIX Server Certificate File " & filePath & " could not be read with the Certificate Password: " & ex.Message)
            Catch ex As Exception
                Return New ObixServerCertChoice(Nothing, True, "oBIX Server Certificate File " & filePath & " could not be read: " & ex.Message)
            End Try

            If loadedCert.HasPrivateKey = False Then
                ' The caller never receives this certificate, so it is disposed here.
                loadedCert.Dispose()
                Return New ObixServerCertChoice(Nothing, True, "oBIX Server Certificate File " & filePath & " has no private key")
            End If

            Return New ObixServerCertChoice(loadedCert, True, "")
        End Function

        ''' <summary>
        ''' Reads the oBIX restart flag and clears it as it is read.
        ''' </summary>
        Friend Shared Function TakeRestartFlag() As Boolean
            ' Returns True once per setting of the flag, because reading it clears it.
            If NeedsOBIXServerRestart = False Then Return False
            NeedsOBIXServerRestart = False
            Return True
        End Function

        ''' <summary>
        ''' Applies every oBIX limit and Kestrel override to a host's options. The
        ''' Server header goes off, and the body and request-line ceilings apply to
        ''' every port.
        ''' </summary>
        Friend Shared Sub ApplyLimits(opts As KestrelServerOptions)
            ' The limits go on the server options, so they hold for every listener of the host.
            opts.AddServerHeader = False
            opts.Limits.MaxRequestBodySize = MaxRequestBodyBytes
            opts.Limits.MaxRequestLineSize = MaxRequestLineBytes
        End Sub

        ''' <summary>
        ''' Applies the TLS settings to a Kestrel HttpsConnectionAdapter options.
        ''' Used by the HTTPS listener: certificate and restricted TLS versions.
        ''' </summary>
        Friend Shared Sub ApplyTls(https As HttpsConnectionAdapterOptions, cert As X509Certificate2)
            https.ServerCertificate = cert
            ' Overrides the OS default, so the HTTPS port refuses anything older than TLS 1.2.
            https.SslProtocols = ServedTlsProtocols
        End Sub

        ''' <summary>
        ''' True while the server is running.
        ''' </summary>
        Friend Shared ReadOnly Property IsRunning As Boolean
            Get
                SyncLock _gate
                    Return _hosts.Count > 0
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' Starts the server with the current settings, per the endpoint plan. It
        ''' is a no-op when there is nothing to serve or it is already running.
        ''' </summary>
        Friend Shared Sub Start()
            SyncLock _gate
                ' A second Start while hosts run is a no-op, so no port is bound twice.
                If _hosts.Count > 0 Then Return

                ' One listener per enabled port. An HTTPS listener that can't start
                ' - no certificate, no private key, unreadable certificate file -
                ' is skipped. A bind failure is logged and reported to the
                ' diagnostics. One broken port never prevents the other starting.
                Dim listeners As List(Of ObixServerListener) = ListenPlan(oBIXServerEnable, oBIXServerPortNumber, oBIXServerSSLPortNumber)
                ' Returns before the diagnostics are told of a start, so a disabled server records
                ' no port states.
                If listeners.Count = 0 Then Return

                Dim portStates As New List(Of ObixServerPortState)()
                Dim certState As ObixServerCertState = Nothing

                ' The plain HTTP port is unencrypted, so warn in the log.
                Dim warning As String = PlainHttpWarning(listeners)
                ' Logged once per Start. It is not repeated per request.
                If warning.Length > 0 Then FENREVELLogs.LogSystemError(0, False, LogArea, LogGroup, "Warning", 1, warning, True, False, "")


                For Each listener As ObixServerListener In listeners
                    Dim httpsCert As X509Certificate2 = Nothing
                    Dim certFromFile As Boolean = False
                    If listener.Https Then
                        ' The certificate is chosen anew on every Start, so a changed file or
                        ' password takes effect on restart. certState stays Nothing when the plan
                        ' has no HTTPS listener.
                        Dim chosen As ObixServerCertChoice = ChooseCertificate(oBIXServerCertFile, oBIXServerCertPassword, AddressOf ZalreZo.CalraRen.RESTAPI.GetNodeServerCert)
                        certState = ObixServerCertState.Of(chosen)
                        If chosen.Certificate Is Nothing Then
                            ' The log text adds the port. The port state below keeps only the bare
                            ' problem.
                            Dim certProblem As String = chosen.Problem & ". The HTTPS port " & listener.Port.ToString() & " is not opened."
                            FENREVELLogs.LogSystemError(0, True, LogArea, LogGroup, "Security", 1, certProblem, False, False, "")
                            ZalreZo.oBIXServer.ObixServerDiagnostics.Live.Problem(certProblem, DateTime.Now)
                            portStates.Add(New ObixServerPortState(listener.Port, True, False, chosen.Problem))
                            Continue For
                        End If
                        httpsCert = chosen.Certificate
                        certFromFile = chosen.FromFile
                    End If

                    Dim appHost As WebApplication = Nothing
                    Try
                        ' A host goes into _hosts only after StartAsync succeeds, so IsRunning
                        ' counts only hosts that bound.
                        appHost = BuildHost(listener, httpsCert)
                        appHost.StartAsync().GetAwaiter().GetResult()
                        _hosts.Add(appHost)
                        If certFromFile Then _fileCerts.Add(httpsCert)
                        portStates.Add(New ObixServerPortState(listener.Port, listener.Https, True, ""))
                        If FENREVELLogs.m_LogTransactionsoBIXServer Then FENREVELLogs.LogTransaction("oBIX Server: listening on " & listener.Name)
                    Catch ex As Exception
                        ' A busy or reserved port. Log it, surface it, but try the next listener.
                        If Not appHost Is Nothing Then
                            Try
                                ' The half-built host is disposed with a bounded wait. Its errors
                                ' are swallowed so the bind failure is the one reported.
                                appHost.DisposeAsync().AsTask().Wait(TimeSpan.FromSeconds(5))
                            Catch
                            End Try
                        End If
                        If certFromFile AndAlso Not _fileCerts.Contains(httpsCert) Then httpsCert.Dispose()
                        Dim bindProblem As String = "oBIX Server could not listen on " & listener.Name &
                                                    ": " & BindFailureText(ex)
                        FENREVELLogs.LogSystemError(0, True, LogArea, LogGroup, "Error", 1, bindProblem, False, False, "")
                        ZalreZo.oBIXServer.ObixServerDiagnostics.Live.Problem(bindProblem, DateTime.Now)
                        portStates.Add(New ObixServerPortState(listener.Port, listener.Https, False, BindFailureText(ex)))
                    End Try
                Next listener

                ' The watch sweep runs only while at least one port is bound.
                If _hosts.Count > 0 AndAlso _sweep Is Nothing Then _sweep = New Threading.Timer(AddressOf SweepWatches, Nothing, SweepPeriod, SweepPeriod)
                ' Reported even when every port failed. portStates then holds only failures.
                ZalreZo.oBIXServer.ObixServerDiagnostics.Live.Started(portStates, certState)
            End SyncLock
        End Sub

        ''' <summary>
        ''' The watch sweep timer. Ends any watch which is expired by not receiving the required polling re-up(s)
        ''' and does the same for alarm subscriptions.
        ''' </summary>
        Private Shared Sub SweepWatches(state As Object)
            ' An exception escaping a timer callback ends the process, so each sweep catches its
            ' own. A failing watch sweep does not skip the alarm subscription sweep.
            Try
                Dim engine As ObixServerEngine = ObixServerEngine.Live
                engine.Watches.Sweep(engine.LeaseClock, engine)
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("oBIX Server: error sweeping the watches - " & ex.Message)
            End Try

            Try
                Dim engine As ObixServerEngine = ObixServerEngine.Live
                engine.AlarmSubscriptions.Sweep(engine.LeaseClock, engine)
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("oBIX Server: error sweeping the alarm subscriptions - " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Stops the server, closing the WebSocket sessions and stopping the
        ''' hosts. It is safe to call when already stopped, so the service need
        ''' not track whether it began.
        ''' </summary>
        Friend Shared Sub [Stop]()
            ' The lock covers only the state change. The slow host shutdown below runs outside it,
            ' so IsRunning does not block for the stop waits.
            Dim stopping As List(Of WebApplication)
            Dim releasing As List(Of X509Certificate2)
            SyncLock _gate
                ' Record the stopped state before any socket closes.
                ZalreZo.oBIXServer.ObixServerDiagnostics.Live.Stopped()
                ' The timer is gone before the hosts stop, so no sweep runs against a stopping
                ' server.
                If Not _sweep Is Nothing Then
                    _sweep.Dispose()
                    _sweep = Nothing
                End If

                ' Take the hosts out of _hosts so the server reads as stopped as the hosts come down.
                stopping = New List(Of WebApplication)(_hosts)
                _hosts.Clear()
                releasing = New List(Of X509Certificate2)(_fileCerts)
                _fileCerts.Clear()
            End SyncLock

            Try
                ' The push sessions close first, so the host's wait covers them.
                ObixServerWsSessions.Live.CloseAll(ObixServerWsSession.CloseGoingAway, "The oBIX server is stopping.", ObixServerWsSession.CloseWait)

                ' Each host gets up to 10 seconds to stop and 5 to dispose.
                StopHosts(stopping)
                For Each fileCert As X509Certificate2 In releasing
                    fileCert.Dispose()
                Next fileCert
            Finally
                ' Now that the hosts are down, drop the watches and alarm subscriptions.
                Dim engine As ObixServerEngine = ObixServerEngine.Live
                ' The nested Try makes the alarm subscriptions close even when closing the watches
                ' throws.
                Try
                    engine.Watches.CloseAll(engine)
                Finally
                    engine.AlarmSubscriptions.CloseAll(engine)
                End Try
            End Try

        End Sub

        ''' <summary>
        ''' Stops and disposes each of the WebApplications, logging any failure.
        ''' </summary>
        Private Shared Sub StopHosts(ByVal stopping As List(Of WebApplication))
            If stopping.Count = 0 Then Return
            For Each appHost As WebApplication In stopping
                Try
                    ' Wait with a timeout returns False on overrun instead of throwing. A slow
                    ' host is left and the loop goes on to the next.
                    appHost.StopAsync().Wait(TimeSpan.FromSeconds(10))
                    appHost.DisposeAsync().AsTask().Wait(TimeSpan.FromSeconds(5))
                Catch ex As Exception
                    If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("oBIX Server: error stopping - " & ex.Message)
                End Try
            Next appHost
            ' Logged even when a host failed to stop.
            If FENREVELLogs.m_LogTransactionsoBIXServer Then FENREVELLogs.LogTransaction("oBIX Server: stopped")
        End Sub

        ''' <summary>
        ''' Restarts the oBIX server with the latest settings. Guarded against reentry, a second request made
        ''' while one is in progress is deferred as a restart-flag rather than run at the same time to avoid conflicts.
        ''' </summary>
        Friend Shared Sub Restart()
            ' Only the caller that moves _restarting from 0 to 1 runs the restart. A concurrent
            ' caller sets the flag and returns at once.
            If Threading.Interlocked.CompareExchange(_restarting, 1, 0) <> 0 Then
                NeedsOBIXServerRestart = True
                Return
            End If

            Try
                ' Stop must come first, because Start is a no-op while any host is held.
                [Stop]()
                Start()
            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then FENREVELLogs.LogError("oBIX Server: restart failed - " & ex.Message)
            Finally
                ' Cleared in Finally, so a failed restart does not block every later one.
                Threading.Interlocked.Exchange(_restarting, 0)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the host for one listener: Kestrel bound to the listener's port
        ''' on any IP, HTTP/1.1 only, TLS on an HTTPS listener, WebSockets enabled
        ''' and every request sent to <see cref="Dispatch"/>.
        ''' </summary>
        Private Shared Function BuildHost(listener As ObixServerListener, cert As X509Certificate2) As WebApplication
            Dim builder As WebApplicationBuilder = WebApplication.CreateBuilder()
            builder.WebHost.ConfigureLogging(AddressOf ZalreZo.CalraRen.RESTAPI.LocalConfigureLogging)
            builder.WebHost.ConfigureKestrel(
                Sub(opts As KestrelServerOptions)
                    ApplyLimits(opts)
                    ' Binds every IPv4 and IPv6 address on the port.
                    opts.ListenAnyIP(listener.Port,
                        Sub(lo As ListenOptions)
                            ' HTTP/1.1 only. A WebSocket upgrade here uses the HTTP/1.1 Upgrade
                            ' handshake.
                            lo.Protocols = HttpProtocols.Http1
                            If listener.Https Then
                                ' The certificate is captured by the lambda, so it must stay
                                ' undisposed while the host runs.
                                lo.UseHttps(Sub(h As HttpsConnectionAdapterOptions) ApplyTls(h, cert))
                            End If
                        End Sub)
                End Sub)
            Dim appHost As WebApplication = builder.Build()
            ' Must come before Run. Run is terminal, and middleware added after it never runs.
            appHost.UseWebSockets()
            RunExtensions.Run(appHost, AddressOf Dispatch)
            Return appHost
        End Function

        ''' <summary>
        ''' Serves one port. 404 for a path that falls under no endpoint (/obix or /obix10),
        ''' a WebSocket upgrade to the connection handler, and everything else to the request handler.
        ''' </summary>
        Private Shared Function Dispatch(ctx As HttpContext) As Task

            ' A WebSocket upgrade on an upgrade path goes to the upgrade handler.
            If ctx.WebSockets.IsWebSocketRequest AndAlso ObixServerWsSession.IsUpgradePath(ctx.Request.Path.Value) Then
                ' Checked before the endpoint filter, so an upgrade is routed by IsUpgradePath
                ' alone.
                Return UpgradeHandler.Invoke(ctx)
            End If

            ' A request outside every oBIX endpoint is counted and refused with 404.
            Dim features As IHttpRequestFeature = ctx.Features.Get(Of IHttpRequestFeature)()
            ' The request feature can be absent. Nothing is then passed as the raw target, and
            ' only the parsed path decides.
            If IsObixRequest(ctx.Request.Path.Value, If(features Is Nothing, Nothing, features.RawTarget)) = False Then
                ' Counted as answered with no object and no error, so 404s appear in the
                ' diagnostics.
                ZalreZo.oBIXServer.ObixServerDiagnostics.Live.Answered(Nothing, Nothing, DateTime.Now)
                ctx.Response.StatusCode = 404
                Return Task.CompletedTask
            End If

            ' Return the request data to the handler delegate for processing
            Return RequestHandler.Invoke(ctx)
        End Function

        ''' <summary>
        ''' True when the request falls under an oBIX endpoint, by the parsed path
        ''' or by the raw request-target. Either is enough.
        ''' </summary>
        Friend Shared Function IsObixRequest(path As String, rawTarget As String) As Boolean
            Return IsObixPath(path) OrElse IsObixPath(ObixServerHandler.RawPathOf(rawTarget))
        End Function

        ''' <summary>
        ''' Names a failure of the listen socket in a way for an oBIX Server user to understand.
        ''' The normal reason is the port is already bound or reserved by operating system.
        ''' </summary>
        Friend Shared Function BindFailureText(ex As Exception) As String
            Dim inner As Exception = ex
            ' Kestrel can wrap the socket error in other exceptions, so the whole InnerException
            ' chain is searched.
            Do While Not inner Is Nothing
                Dim socketEx As SocketException = TryCast(inner, SocketException)
                If Not socketEx Is Nothing Then
                    ' Only these two codes get the friendlier text.
                    If socketEx.SocketErrorCode = SocketError.AddressAlreadyInUse OrElse socketEx.SocketErrorCode = SocketError.AccessDenied Then
                        Return "the port is already in use or reserved by another program (" & socketEx.Message & ")"
                    End If
                End If
                inner = inner.InnerException
            Loop
            ' Any other failure reports the outermost message, not the inner socket one.
            Return ex.Message
        End Function

    End Class

End Namespace
