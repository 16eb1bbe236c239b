' Hosts an ASP.NET Core Kestrel web server for REST controllers and WebSockets, plus two fixed
' endpoints that report the secure config port and serve a certificate. Run builds the application
' in order: controllers with Newtonsoft JSON settings, a ConfigStore service, compression, CORS,
' Kestrel listeners and logging. It then adds a middleware that can refuse plain HTTP, maps
' routes, starts a 30-second WebSocket ping timer and waits in RunAsync until the host stops.
' HTTPS listeners get their certificate from a thumbprint lookup in Windows machine stores, from a
' certificate file on other platforms, or from a cached self-signed certificate that is created on
' demand and saved as a PFX. The shared fields rHost, wsTimer and m_AutoRESTCert carry state
' between Run, Shutdown and the certificate helpers.
#Region "Imports"
Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Web
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Hosting
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Features
Imports Microsoft.AspNetCore.ResponseCompression
Imports Microsoft.AspNetCore.Server.Kestrel.Core
Imports Microsoft.AspNetCore.StaticFiles
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Hosting
Imports Microsoft.Extensions.Logging
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization
Imports ZalreZo.CalraRen.UIEngine
#End Region

Namespace CalraRen
''' <summary>
''' Every member is Shared, so the class holds one host for the whole process, and a second Run call
''' would replace rHost.
''' </summary>
Public Class RESTAPI

    ''' <summary>
    ''' Set by Run after Build. Shutdown only stops the host when this is non-null, so calling
    ''' Shutdown before Run just writes the stop log entry.
    ''' </summary>
    Private Shared rHost As WebApplication
    ''' <summary>
    ''' Created lazily by startWsTimer and cleared by stopWsTimer, so Nothing means no session
    ''' pinging is active.
    ''' </summary>
    Private Shared wsTimer As Timers.Timer

    ''' <summary>
    ''' The loaded OAS REST self-signed server certificate (cached). Populated
    ''' on first use by <see cref="GetOrCreateSelfSignedRESTCert"/>.
    ''' </summary>
    Private Shared m_AutoRESTCert As X509Certificate2 = Nothing

    ''' <summary>
    ''' Returns the secure config port when one is configured (greater than zero), and the primary
    ''' port otherwise. For example, a secure port of 0 with a primary port of 8080 gives 8080, and
    ''' a secure port of 8443 gives 8443.
    ''' </summary>
    Friend Shared Function ConfigGuardPort() As Integer

        If RESTWebConfigSecurePort > 0 Then
            Return RESTWebConfigSecurePort
        Else
            Return RESTWebPortNumber
        End If


    End Function


    ''' <summary>
    ''' Runs on a thread-pool thread when the timer fires, outside any request, and passes the work
    ''' to PingSessions.
    ''' </summary>
    Public Shared Sub wsTimerElapsed(obj As Object, args As Timers.ElapsedEventArgs)
        PingSessions()
    End Sub

    ''' <summary>
    ''' The interval is 30000 ms (30 seconds), and AutoReset makes it repeat. AddHandler sits only
    ''' in the creation branch, so calling this again just stops and restarts the countdown without
    ''' attaching a second handler.
    ''' </summary>
    Public Shared Sub startWsTimer()

        If wsTimer Is Nothing Then
            wsTimer = New Timers.Timer(30000)
            AddHandler wsTimer.Elapsed, AddressOf wsTimerElapsed
            wsTimer.AutoReset = True
        Else
            wsTimer.Stop()
        End If

        wsTimer.Start()
    End Sub

    ''' <summary>
    ''' Clearing the field after Stop means a later startWsTimer builds a new timer and attaches the
    ''' handler again, instead of restarting this one.
    ''' </summary>
    Public Shared Sub stopWsTimer()

        If wsTimer IsNot Nothing Then
            wsTimer.Stop()
            wsTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Holds the session-list lock for the whole sweep and each session's socket lock while
    ''' sending, so sessions and sockets cannot be added or removed during enumeration. Only sockets
    ''' in the Open state get the "token" message. A failed send is caught and ignored, so one
    ''' broken socket does not end the sweep for the rest.
    ''' </summary>
    Public Shared Sub PingSessions()
        SyncLock WebRESTSession.SessionListLock
            For Each se As WebRESTSession In WebRESTSession.SessionList.Values
                If se.webSockets IsNot Nothing Then
                    SyncLock se.webSocketsLock
                        For Each sock As OASWebSocket In se.webSockets.Values
                            If sock.sock.State = Net.WebSockets.WebSocketState.Open Then
                                Try
                                    sock.Send("token", True).RunSynchronously()
                                Catch ex As Exception

                                End Try
                            End If
                        Next
                    End SyncLock
                End If
            Next
        End SyncLock
    End Sub


    ''' <summary>
    ''' Copies the framework's default compressible MIME types and adds SVG, so SVG responses are
    ''' compressed as well. Only the gzip provider is registered. This has no effect until
    ''' UseResponseCompression is called in Run.
    ''' </summary>
    Public Shared Sub LocalCompressionOptions(builder As WebApplicationBuilder)
        Dim mimeTypes As New List(Of String)
        For Each type As String In ResponseCompressionDefaults.MimeTypes
            mimeTypes.Add(type)
        Next
        mimeTypes.Add("image/svg+xml")

        builder.Services.AddResponseCompression(Sub(options As ResponseCompressionOptions)
                                                    options.Providers.Add(Of GzipCompressionProvider)()
                                                    options.MimeTypes = mimeTypes.ToArray
                                                End Sub)

        ' Fastest trades compression ratio for lower CPU cost on each response.
        builder.Services.Configure(Of GzipCompressionProviderOptions)(Sub(options) options.Level = IO.Compression.CompressionLevel.Fastest)

    End Sub


    ''' <summary>
    ''' Builds one policy that allows any origin, method and header, and lets browsers cache
    ''' preflight results for 60 minutes. The name "CorsPolicy" must match the UseCors call in Run,
    ''' or the policy is never applied.
    ''' </summary>
    Public Shared Sub LocalCORSOptions(builder As WebApplicationBuilder)

        Dim corsBuilder As New Microsoft.AspNetCore.Cors.Infrastructure.CorsPolicyBuilder()
        corsBuilder.AllowAnyOrigin() ' For anyone access.
        corsBuilder.AllowAnyMethod()
        corsBuilder.AllowAnyHeader()
        corsBuilder.SetPreflightMaxAge(TimeSpan.FromMinutes(60))

        Dim corsPolicy As Microsoft.AspNetCore.Cors.Infrastructure.CorsPolicy = corsBuilder.Build()

        builder.Services.AddCors(Sub(options As Microsoft.AspNetCore.Cors.Infrastructure.CorsOptions)
                                     options.AddPolicy("CorsPolicy", corsPolicy)
                                 End Sub)

    End Sub

    ''' <summary>
    ''' Caps plain connections at 200 and upgraded (WebSocket) connections at 200 more. Setting both
    ''' data rates to Nothing turns off Kestrel's minimum-throughput checks, so slow clients are not
    ''' dropped. AllowSynchronousIO lets code use blocking reads and writes on request and response
    ''' streams, which Kestrel rejects by default.
    ''' </summary>
    Public Shared Sub LocalKestrelOptions(opts As KestrelServerOptions)

        opts.Limits.MaxConcurrentConnections = 200
        opts.Limits.MaxConcurrentUpgradedConnections = 200
        opts.Limits.MinRequestBodyDataRate = Nothing
        opts.Limits.MinResponseDataRate = Nothing
        opts.AllowSynchronousIO = True


        ' Register the primary REST/WebHMI listener.  When SSL is enabled
        ' the primary port is bound as HTTPS; otherwise it is plain HTTP.
        If RESTWebUseSSL = True Then
            opts.ListenAnyIP(RESTWebPortNumber, AddressOf LocalSSLListenOptions)
        Else
            opts.ListenAnyIP(RESTWebPortNumber)
        End If

        ' Register the separate secure Web Config port, which always uses HTTPS
        ' with the OAS self-signed certificate.
        If RESTWebConfigSecurePort > 0 AndAlso RESTWebConfigSecurePort <> RESTWebPortNumber Then
            Try
                opts.ListenAnyIP(RESTWebConfigSecurePort, AddressOf LocalConfigSSLListenOptions)
            Catch ex As Exception
                LogSystemError(0, True, "REST", "Web", "Security", 1,
                               "Could not open the secure Web Config port " & RESTWebConfigSecurePort.ToString() & ": " & ex.Message, False, False, "")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Configures the HTTPS listener for the primary REST/WebHMI port. Uses the
    ''' admin-configured customer certificate when one is present, otherwise
    ''' the OAS-generated self-signed certificate.
    ''' </summary>
    Public Shared Sub LocalSSLListenOptions(opts As ListenOptions)

        ' Restricting to HTTP/1.1 means TLS connections on this port never negotiate HTTP/2.
        opts.Protocols = Microsoft.AspNetCore.Server.Kestrel.Core.HttpProtocols.Http1

        ' Prefer the admin-configured customer certificate when one is present.
        If OASSystem.WinOS Then
            Dim svrCert As X509Certificate2 = Nothing
            ' Searches the LocalMachine personal store (the default store name for this
            ' constructor) and then the "WebHosting" store. The test is plain string equality with
            ' the trimmed setting, so it must match the uppercase hex Thumbprint exactly. Exit For
            ' leaves only the inner loop, so the second store is still searched, and a match there
            ' replaces one found in the first.
            If Not String.IsNullOrWhiteSpace(RESTWebCertWin) Then
                Dim certStores As New List(Of X509Store)
                certStores.Add(New X509Store(StoreLocation.LocalMachine))
                certStores.Add(New X509Store("WebHosting", StoreLocation.LocalMachine))

                For Each certStore As X509Store In certStores

                    certStore.Open(OpenFlags.ReadOnly)

                    For Each cert As X509Certificate2 In certStore.Certificates
                        If cert.Thumbprint = RESTWebCertWin.Trim Then
                            svrCert = cert
                            Exit For
                        End If
                    Next
                    certStore.Close()

                Next
            End If
            ' An empty thumbprint setting or no matching certificate both fall back to the shared
            ' self-signed certificate.
            If svrCert Is Nothing Then
                svrCert = GetOrCreateSelfSignedRESTCert()
            End If

            If svrCert IsNot Nothing Then
                opts.UseHttps(svrCert)
            Else
                LogSystemError(0, True, "REST", "Web", "Security", 1,
                               "REST SSL is enabled but no certificate is available (customer cert not found and auto self-signed cert could not be created). HTTPS will not work until a certificate is provided.", False, False, "")
            End If
        Else
            ' The file is passed straight to UseHttps with no password, so it must load without
            ' one.
            If Not String.IsNullOrWhiteSpace(RESTWebCertFile) AndAlso File.Exists(RESTWebCertFile) Then
                opts.UseHttps(RESTWebCertFile)
            Else
                Dim autoCert As X509Certificate2 = GetOrCreateSelfSignedRESTCert()
                If autoCert IsNot Nothing Then
                    opts.UseHttps(autoCert)
                Else
                    LogSystemError(0, True, "REST", "Web", "Security", 1,
                                   "REST SSL is enabled but no certificate is available (customer cert file not found and auto self-signed cert could not be created). HTTPS will not work until a certificate is provided.", False, False, "")
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Configures the HTTPS listener for the dedicated secure Web Config port.
    ''' Always uses the OAS self-signed certificate.
    ''' </summary>
    Public Shared Sub LocalConfigSSLListenOptions(opts As ListenOptions)

        ' Unlike the primary listener, no administrator-supplied certificate is looked at here;
        ' this port always uses the same self-signed instance that the certificate endpoint
        ' serves.
        opts.Protocols = Microsoft.AspNetCore.Server.Kestrel.Core.HttpProtocols.Http1

        ' The secure Web Config port always serves traffic over HTTPS with the
        ' auto self-signed certificate.
        Dim autoCert As X509Certificate2 = GetOrCreateSelfSignedRESTCert()
        If autoCert IsNot Nothing Then
            opts.UseHttps(autoCert)
        Else
            LogSystemError(0, True, "REST", "Web", "Security", 1,
                           "The secure Web Config port could not obtain its auto self-signed certificate; HTTPS on the Web Config port will not work until the certificate can be created.", False, False, "")
        End If

    End Sub


    ''' <summary>
    ''' Uses the same lookup order as LocalSSLListenOptions, but returns the first match at once and
    ''' closes that store first. Any exception during the lookup, such as a store that cannot be
    ''' opened or a file that cannot be read, is swallowed and leads to the self-signed fallback, as
    ''' does finding no match.
    ''' </summary>
    Friend Shared Function GetNodeServerCert() As X509Certificate2
        Try
            If OASSystem.WinOS Then
                If Not String.IsNullOrWhiteSpace(RESTWebCertWin) Then
                    Dim certStores As New List(Of X509Store)
                    certStores.Add(New X509Store(StoreLocation.LocalMachine))
                    certStores.Add(New X509Store("WebHosting", StoreLocation.LocalMachine))

                    For Each certStore As X509Store In certStores

                        certStore.Open(OpenFlags.ReadOnly)

                        For Each cert As X509Certificate2 In certStore.Certificates
                            If cert.Thumbprint = RESTWebCertWin.Trim Then
                                certStore.Close()
                                Return cert
                            End If
                        Next
                        certStore.Close()

                    Next
                End If
            Else
                If Not String.IsNullOrWhiteSpace(RESTWebCertFile) AndAlso File.Exists(RESTWebCertFile) Then
                    ' Loads the file without a password, matching how UseHttps reads the same
                    ' path.
                    Return New X509Certificate2(RESTWebCertFile)
                End If
            End If
        Catch
        End Try

        ' Fall back to the auto self-signed OAS certificate.
        Return GetOrCreateSelfSignedRESTCert()
    End Function

    ''' <summary>
    ''' Loads (or lazily creates) the OAS REST self-signed server certificate.
    ''' The certificate is generated on first use, persisted as a
    ''' password-protected PFX in a "rest" folder under the OAS program-data
    ''' (Windows) / base (Linux) directory, and installed into the machine
    ''' Trusted Root store on Windows (subject to the
    ''' <c>RESTWebAutoTrustLocalCert</c> setting).
    ''' </summary>
    ''' <returns>
    ''' The self-signed certificate (including its private key), or Nothing if it
    ''' could not be created.
    ''' </returns>
    Public Shared Function GetOrCreateSelfSignedRESTCert() As X509Certificate2

        ' After the first success, every call returns the same cached instance. A Nothing result
        ' is not cached, so a failed creation is tried again on the next call.
        If m_AutoRESTCert IsNot Nothing Then
            Return m_AutoRESTCert
        End If

        Try
            ' On Windows the certificate folder lives under ProgramData;
            ' on Linux it is under the OAS base directory.
            Dim certFolder As String
            If OASSystem.WinOS Then
                certFolder = Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                    OEMSettings.OEM_ProgramData_Folder, "rest")
            Else
                certFolder = Path.Combine(OASSystem.baseDir, "rest")
            End If
            ' CreateDirectory does nothing when the folder already exists, so this is safe to run
            ' on every call.
            Directory.CreateDirectory(certFolder)
            Dim certPath As String = Path.Combine(certFolder, "oas-rest-selfsigned.pfx")
            Dim pfxPassword As String = "oas-rest-selfsigned"
            ' Exportable lets the private key be exported again. PersistKeySet keeps the imported
            ' key after the loading object is gone, which matters because the instance is cached
            ' and handed to Kestrel.
            Dim storageFlags As X509KeyStorageFlags = X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.PersistKeySet

            If File.Exists(certPath) Then
                Try
                    Dim existing As New X509Certificate2(File.ReadAllBytes(certPath), pfxPassword, storageFlags)
                    ' A saved certificate is reused only if it loads with the password, has a
                    ' private key and is still valid more than one day from now. For example, one
                    ' that expires in 12 hours is replaced. A load failure also leads to
                    ' regeneration, which overwrites the file.
                    If existing.HasPrivateKey AndAlso existing.NotAfter > DateTime.Now.AddDays(1) Then
                        m_AutoRESTCert = existing
                        EnsureLocalMachineTrustWindows(m_AutoRESTCert)
                        Return m_AutoRESTCert
                    End If
                Catch
                    ' Fall through and regenerate an invalid/expired cert.
                End Try
            End If

            ' Generate a fresh RSA key and self-signed certificate.
            Using rsaKey As RSA = RSA.Create(2048)
                ' Uses a new 2048-bit RSA key, signed with SHA-256 and PKCS#1 padding, and with a
                ' fixed subject name.
                Dim req As New CertificateRequest("CN=OAS REST (self-signed)", rsaKey, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
                ' Marks the certificate as an end-entity certificate that cannot sign other
                ' certificates; the extension is non-critical.
                req.CertificateExtensions.Add(New X509BasicConstraintsExtension(False, False, 0, False))
                ' Key usages allow TLS key exchange by RSA encryption and digital signatures.
                req.CertificateExtensions.Add(New X509KeyUsageExtension(X509KeyUsageFlags.KeyEncipherment Or X509KeyUsageFlags.DigitalSignature, False))
                req.CertificateExtensions.Add(New X509EnhancedKeyUsageExtension(
                    New OidCollection From {New Oid("1.3.6.1.5.5.7.3.1")}, False))

                ' Subject alternative names cover localhost, the IPv4 and IPv6 loopback addresses,
                ' the machine's host name and each IPv4 and IPv6 address it resolves to, so
                ' clients using any of these names pass hostname checks. If name resolution fails,
                ' only the loopback entries remain. The addresses are recorded once at generation,
                ' so a later address change is not reflected until the certificate is regenerated.
                Dim sanBuilder As New SubjectAlternativeNameBuilder()
                sanBuilder.AddDnsName("localhost")
                sanBuilder.AddIpAddress(System.Net.IPAddress.Loopback)
                sanBuilder.AddIpAddress(System.Net.IPAddress.IPv6Loopback)
                Try
                    Dim hostName As String = System.Net.Dns.GetHostName()
                    If Not String.IsNullOrWhiteSpace(hostName) Then
                        sanBuilder.AddDnsName(hostName)
                        For Each addr As System.Net.IPAddress In System.Net.Dns.GetHostAddresses(hostName)
                            If addr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork OrElse
                               addr.AddressFamily = System.Net.Sockets.AddressFamily.InterNetworkV6 Then
                                sanBuilder.AddIpAddress(addr)
                            End If
                        Next
                    End If
                Catch
                End Try
                req.CertificateExtensions.Add(sanBuilder.Build(False))

                ' The validity starts one day in the past so clients whose clocks run slightly
                ' behind still accept it, and it ends ten years ahead. Combined with the one-day
                ' check above, the saved file is reused for about ten years.
                Dim selfSigned As X509Certificate2 = req.CreateSelfSigned(DateTimeOffset.Now.AddDays(-1), DateTimeOffset.Now.AddYears(10))
                Using certObj As X509Certificate2 = selfSigned
                    ' The certificate is exported to PFX and then re-imported with storageFlags.
                    ' The bytes written to disk and the cached instance therefore share one key,
                    ' and the object from CreateSelfSigned can be disposed.
                    Dim pfxBytes As Byte() = certObj.Export(X509ContentType.Pfx, pfxPassword)

                    Try
                        ' A failed write is ignored, so the next process start finds no file and
                        ' makes a new certificate with a new thumbprint.
                        File.WriteAllBytes(certPath, pfxBytes)
                    Catch ex As Exception
                        ' A read-only data folder should not prevent using the cert in memory.
                    End Try

                    m_AutoRESTCert = New X509Certificate2(pfxBytes, pfxPassword, storageFlags)
                End Using
            End Using

            ' Trust installation runs both here and on the reload path above, so every process
            ' start that gets a certificate makes sure it is trusted.
            EnsureLocalMachineTrustWindows(m_AutoRESTCert)
            Return m_AutoRESTCert
        Catch ex As Exception
            LogSystemError(0, True, "REST", "Web", "Security", 1,
                           "Auto self-signed REST certificate could not be created: " & ex.Message, False, False, "")
            ' Callers treat Nothing as "no self-signed certificate", log their own message and
            ' carry on without it.
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds the OAS self-signed REST certificate's public certificate to the
    ''' machine Trusted Root store (Windows only), so a browser on the host
    ''' machine automatically trusts the secure HTTPS listener.
    ''' </summary>
    ''' <remarks>
    ''' Requires administrative/LocalSystem privilege for the LocalMachine
    ''' Trusted Root store and is gated behind <c>RESTWebAutoTrustLocalCert</c>.
    ''' Failure is logged and never aborts listener setup.
    ''' </remarks>
    Private Shared Sub EnsureLocalMachineTrustWindows(cert As X509Certificate2)

        ' Does nothing for a null certificate, on non-Windows systems, or when the auto-trust
        ' setting is off.
        If cert Is Nothing OrElse Not OASSystem.WinOS OrElse RESTWebAutoTrustLocalCert = False Then
            Return
        End If

        Try
            ' Only the public part (X509ContentType.Cert) is added to the root store, so the
            ' private key never goes there.
            Using pubCert As New X509Certificate2(cert.Export(X509ContentType.Cert))
                Using rootStore As New X509Store(StoreName.Root, StoreLocation.LocalMachine)
                    rootStore.Open(OpenFlags.ReadWrite)

                    ' The thumbprint lookup makes this idempotent, so reloading the same PFX at
                    ' each start adds nothing. A regenerated certificate has a new thumbprint and
                    ' is added next to any earlier ones, which are not removed.
                    Dim existing As X509Certificate2Collection =
                        rootStore.Certificates.Find(X509FindType.FindByThumbprint, pubCert.Thumbprint, False)
                    If existing Is Nothing OrElse existing.Count = 0 Then
                        rootStore.Add(pubCert)
                        LogSystemError(0, False, "REST", "Web", "Security", 1,
                                       "Installed the OAS self-signed REST certificate into Trusted Root (Local Machine) so browsers on this machine trust the secure Web Config port. Thumbprint: " & pubCert.Thumbprint, False, False, "")
                    End If

                    rootStore.Close()
                End Using
            End Using
        Catch ex As Exception
            LogSystemError(0, True, "REST", "Web", "Security", 1,
                           "Could not add the OAS self-signed REST certificate to Trusted Root (Local Machine): " & ex.Message & " Browsers on this machine will show a certificate warning until it is trusted manually (installing to Local Machine Trusted Root requires administrative/LocalSystem privilege).", False, False, "")
        End Try

    End Sub

    ''' <summary>
    ''' Forces the Production environment name. The minimum level is Error, but the
    ''' "Microsoft.AspNetCore" category filter overrides it, so framework warnings still appear.
    ''' Output goes to the console.
    ''' </summary>
    Public Shared Sub LocalConfigureLogging(ctx As WebHostBuilderContext, logging As ILoggingBuilder)

        Dim loggingLevel As Microsoft.Extensions.Logging.LogLevel = LogLevel.Error
        ctx.HostingEnvironment.EnvironmentName = Environments.Production
        logging.SetMinimumLevel(loggingLevel)
        logging.AddFilter("Microsoft.AspNetCore", LogLevel.Warning)

        logging.AddConsole()

    End Sub

    'Static Variables
    Public Shared ReadOnly Property OS As OSPlatform
        Get
            ' Checks Linux, then Windows, then OSX. Any other platform throws, so the starting
            ' Windows value is either confirmed, replaced or never returned.
            Dim platform As OSPlatform = OSPlatform.Windows
            If (RuntimeInformation.IsOSPlatform(OSPlatform.Linux)) Then
                platform = OSPlatform.Linux
            ElseIf (RuntimeInformation.IsOSPlatform(OSPlatform.Windows)) Then
                platform = OSPlatform.Windows
            ElseIf (RuntimeInformation.IsOSPlatform(OSPlatform.OSX)) Then
                platform = OSPlatform.OSX
            Else
                Throw New InvalidOperationException(String.Format("Invalid OSPlatform: {0}",
                                                                  RuntimeInformation.OSDescription))
            End If

            Return platform
        End Get
    End Property

    Public Shared Async Function Run() As Task

        ' No command-line arguments are passed, so configuration comes only from the builder's
        ' default sources.
        Dim builder As WebApplicationBuilder = WebApplication.CreateBuilder()

        ' Each AddApplicationPart points MVC at the assembly holding that controller type, so
        ' controllers outside the entry assembly are found by MapControllers.
        builder.Services.AddControllers().AddApplicationPart(Assembly.GetAssembly(GetType(RESTControllerBase))) _
                                         .AddApplicationPart(Assembly.GetAssembly(GetType(ErrorController))) _
                                         .AddApplicationPart(Assembly.GetAssembly(GetType(JSONPController))) _
                                         .AddApplicationPart(Assembly.GetAssembly(GetType(StaticContentController))) _
                                         .AddApplicationPart(Assembly.GetAssembly(GetType(WSockController))) _
                                         .AddNewtonsoftJson(Sub(opts)
                                                                ' Null properties are left out, output is compact,
                                                                ' dates are written in ISO format, and
                                                                ' DateParseHandling.None keeps date-like strings as
                                                                ' strings when reading.
                                                                opts.SerializerSettings.NullValueHandling = NullValueHandling.Ignore
                                                                opts.SerializerSettings.Formatting = Formatting.None
                                                                opts.SerializerSettings.DateFormatHandling = DateFormatHandling.IsoDateFormat
                                                                opts.SerializerSettings.DateParseHandling = DateParseHandling.None
                                                            End Sub)

        ' The hosted-service registration resolves this same singleton, so the ConfigStore
        ' injected into controllers is the instance the host starts and stops.
        builder.Services.AddSingleton(Of ConfigStore)(Function(provider) New ConfigStore())
        builder.Services.AddHostedService(Of ConfigStore)(Function(provider) provider.GetRequiredService(Of ConfigStore)())

        ' All service and Kestrel setup has to happen before Build, because the service collection
        ' is read-only afterwards.
        LocalCompressionOptions(builder)
        LocalCORSOptions(builder)
        builder.WebHost.ConfigureKestrel(AddressOf LocalKestrelOptions)
        builder.WebHost.ConfigureLogging(AddressOf LocalConfigureLogging)

        rHost = builder.Build()

        ' Added first in the pipeline, so a refusal happens before WebSockets, routing, CORS,
        ' compression and the exception middleware run. The 403 therefore has no CORS headers. For
        ' example, with RequireSecureREST on, a plain-HTTP request to /ZALTAREN/v2/tags gets 403,
        ' while /ZALTAREN/v2/webconfig/secureinfo passes. StartsWith is case-sensitive, so a
        ' lower-case path is refused.
        rHost.Use(Async Function(context As HttpContext, nextMw As Func(Of Task))

                      If OASNetwork.RequireSecureREST AndAlso Not context.Request.IsHttps Then
                          ' Require-Secure-REST is enabled: plain HTTP is refused with an
                          ' explanatory 403.  Only the Web Config secure-info endpoint
                          ' and the certificate-download endpoint remain reachable over
                          ' plain HTTP so a client can still discover the secure port
                          ' and fetch the OAS certificate.
                          Dim pathStr As Microsoft.AspNetCore.Http.PathString = context.Request.Path
                          ' A request with no path value gives Nothing here, which fails the
                          ' allow-list test and is refused.
                          Dim reqPath As String = pathStr.Value
                          If Not (reqPath IsNot Nothing AndAlso
                                  (reqPath.StartsWith("/ZALTAREN/v2/webconfig/secureinfo") OrElse
                                   reqPath.StartsWith("/ZALTAREN/v2/webconfig/certificate"))) Then
                              context.Response.StatusCode = 403
                              context.Response.ContentType = "application/json"
                              ' The message names the secure port as configured, even when that
                              ' value is 0.
                              Dim refusal As String = "{""status"":""ERROR"",""messages"":[""Plaintext REST is disabled (Require Secure REST). Connect over HTTPS on the secure port " & RESTWebConfigSecurePort.ToString() & "."" ]}"

                              Dim refusalBytes As Byte() = Encoding.UTF8.GetBytes(refusal)
                              Await context.Response.Body.WriteAsync(refusalBytes, 0, refusalBytes.Length)
                              Return
                          End If
                      End If

                      ' HTTPS requests, and all requests when RequireSecureREST is off, go
                      ' straight to the rest of the pipeline.
                      Await nextMw()
                  End Function)

        ' This makes the server send WebSocket ping frames every 120 seconds. It is separate from
        ' the 30-second "token" messages sent by PingSessions.
        Dim webSocketOptions As New WebSocketOptions() With {
            .KeepAliveInterval = TimeSpan.FromSeconds(120)
        }

        ' WebSockets must be enabled before routing so upgrade requests reach the WebSocket
        ' controller as real WebSocket connections.
        rHost.UseWebSockets(webSocketOptions)
        rHost.UseRouting()
        rHost.MapControllers()

        ' Endpoint to expose the HTTPS Web Config port so a client JavaScript application can
        ' discover where to redirect for configuration.
        rHost.MapGet("/ZALTAREN/v2/webconfig/secureinfo",
                     New RequestDelegate(Async Function(context As HttpContext)
                                             context.Response.ContentType = "application/json"
                                             ' For example, a secure port of 8443 gives
                                             ' {"securePort":8443,"enabled":true}, and 0 gives
                                             ' {"securePort":0,"enabled":false}.
                                             Dim enabled As Boolean = RESTWebConfigSecurePort > 0
                                             Dim info As String = "{""securePort"":" & RESTWebConfigSecurePort.ToString() & ",""enabled"":" & If(enabled, "true", "false") & "}"
                                             Dim infoBytes As Byte() = Encoding.UTF8.GetBytes(info)
                                             Await context.Response.Body.WriteAsync(infoBytes, 0, infoBytes.Length)
                                         End Function))
        ' Returns the OAS self-signed certificate as a downloadable file so a web application
        ' can install it for the secure Web Config port.
        rHost.MapGet("/ZALTAREN/v2/webconfig/certificate",
                     New RequestDelegate(Async Function(context As HttpContext)
                                             ' The first request can create and save the
                                             ' certificate if no listener has needed it yet. If
                                             ' creation fails, the response is an empty 404.
                                             Dim cert As X509Certificate2 = GetOrCreateSelfSignedRESTCert()
                                             If cert Is Nothing Then
                                                 context.Response.StatusCode = 404
                                                 Return
                                             End If
                                             ' Only the public certificate in DER form is sent;
                                             ' the private key never leaves the process.
                                             Dim certBytes As Byte() = cert.Export(X509ContentType.Cert)
                                             context.Response.ContentType = "application/x-x509-ca-cert"
                                             context.Response.Headers("Content-Disposition") = "attachment; filename=""oas-config-certificate.cer"""
                                             Await context.Response.Body.WriteAsync(certBytes, 0, certBytes.Length)
                                         End Function))

        ' MapControllers and MapGet only register endpoints. With WebApplication the endpoints run
        ' at the end of the pipeline, so the middleware added here still wraps them.
        rHost.UseResponseCompression()
        ' Error status codes with no body are re-run as an internal request, for example a 404
        ' becomes a request to /error/404, handled by whatever endpoint matches that path.
        rHost.UseStatusCodePagesWithReExecute("/error/{0}")
        rHost.UseCors("CorsPolicy")
        rHost.UseMiddleware(Of RESTExceptionMiddleware)()

        ' The ping timer starts before the host begins listening and keeps running until Shutdown
        ' stops it.
        startWsTimer()

        If m_LogTransactionsRESTAPI Then LogTransaction("RESTAPI/WebHMI listener: Started")

        Try
            ' RunAsync finishes only when the host stops. Startup failures such as a port already
            ' in use surface here, are logged with a stack frame, and then Shutdown is called.
            Await rHost.RunAsync()
        Catch ex As Exception
            LogSystemErrorWithStack(0, True, "Service", "REST API/WebHMI", "Error", 1,
                        "REST API/WebHMI could not start: " & ex.Message, False, False, "", New StackFrame(0, True))
            Call RESTAPI.Shutdown()
        End Try

    End Function

    ''' <summary>
    ''' Stops the ping timer before the host. Exceptions are swallowed, and the Finally always
    ''' writes the stop entry, unlike the start entry, which depends on m_LogTransactionsRESTAPI.
    ''' rHost is not cleared, so a later call tries to stop the same host again.
    ''' </summary>
    Public Shared Async Function Shutdown() As Task

        Try
            If rHost IsNot Nothing Then
                stopWsTimer()
                Await rHost.StopAsync()
            End If
        Catch ex As Exception

        Finally
            LogTransaction("RESTAPI/WebHMI listener: Stopped")
        End Try

    End Function


End Class
End Namespace
