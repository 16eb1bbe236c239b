Imports System.Collections.Concurrent
Imports System.Data.SQLite
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports ZalreZo

''' <summary>
''' Drivers (jobs 27-34): each driver interface is built as the engine's config code builds it
''' (property names and values into ClassDriverInterfaceRuntime), a tag is given to it through
''' UpdateTagConfigs, and the runtime's own pass (EnableToRun) drives it.
''' </summary>
<Collection("Engine")>
Public Class DriverTestsB
    Implements IClassFixture(Of EngineFixture)

    ''' <summary>The started engine reads its licence on its first runtime pass: each test begins behind it.</summary>
    Public Sub New()
        Assert.True(EngineFixture.WaitFor(Function() OASLicense.LicenseScanned))
    End Sub

    ''' <summary>A tag as the engine hands it to a runtime, whose value updates land in a queue.</summary>
    Private Shared Function Tag(source As ClassParameter.ParameterSourceType, path As String, driver As String, rate As Double, data As Object(), got As ConcurrentQueue(Of Object())) As Dictionary(Of String, Object)
        Dim t As New ClassDriverInterfaceTagAndDelegate(source, path, driver, rate, data)
        t.DelegateForValueUpdate = Sub(raw, ts, q, tsOnly) got.Enqueue({If(raw Is Nothing, Nothing, raw.Clone()), q})
        Return New Dictionary(Of String, Object) From {{path, t}}
    End Function

    ''' <summary>Runs the runtime's passes until the condition holds or the time is up.</summary>
    Private Shared Function RunUntil(rt As ClassDriverInterfaceRuntime, cond As Func(Of Boolean), Optional seconds As Integer = 10) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do
            rt.EnableToRun()
            If cond() Then Return True
            Threading.Thread.Sleep(50)
        Loop While sw.Elapsed.TotalSeconds < seconds
        Return False
    End Function

    ''' <summary>
    ''' Database as a tag source stays behind its licences once the licence has been read: the
    ''' runtime's database driver connects to the SQLite file, but reading a field needs the Recipe
    ''' licence and writing one the Data Log licence, so the tag gets a bad-quality update only and a
    ''' write (with Allow Writes on) is refused and leaves the row as it was.
    ''' </summary>
    <Fact>
    Public Sub DatabaseDriverIsRefusedWithoutItsLicences()
        Dim file = Path.Combine(Path.GetTempPath(), "drvB_" & Guid.NewGuid().ToString("N") & ".db")
        Dim rt As ClassDriverInterfaceRuntime = Nothing
        Try
            Using c As New SQLiteConnection("Data Source=" & file)
                c.Open()
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "CREATE TABLE Tank (ID INTEGER, Level REAL); INSERT INTO Tank VALUES (1, 42.5);"
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Assert.False(OASLicense.Recipe_License OrElse OASLicense.DataLog_License)
            rt = New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable", "DBProvider", "DatabaseName", "DBServerName", "AllowWrites"}, New Object() {"DrvB_DB", "Database", True, "SQLite", file, "", True})
            Dim got As New ConcurrentQueue(Of Object())
            rt.UpdateTagConfigs(Tag(ClassParameter.ParameterSourceType.Database, "DrvB_DBTag.Value", "DrvB_DB", 0.1, {"Database", 0.1, "Tank", "Level", ClassOASProperties.DBFieldTypes.Double, "ID=1", "", 0}, got), False)
            Assert.True(RunUntil(rt, Function() got.Any() AndAlso rt.GetUIStatus() = "connected", 5), rt.GetUIStatus())
            ' A write as the engine queues it: table, field, type, where, order by and value in slots 2-7.
            Dim written As New TaskCompletionSource(Of Boolean)()
            Dim item(18) As Object
            item(0) = "Database" : item(2) = "Tank" : item(3) = "Level" : item(4) = ClassOASProperties.DBFieldTypes.Double : item(5) = "ID=1" : item(6) = "" : item(7) = 17.25
            item(11) = False : item(14) = False
            item(13) = New ModuleCommon.DelegateQualityUpdate(Sub(ok) written.TrySetResult(ok))
            rt.UpdateWriteValues(New Object() {item})
            Assert.True(RunUntil(rt, Function() written.Task.IsCompleted, 5))
            Assert.False(written.Task.Result)
            Assert.DoesNotContain(got, Function(v) CBool(v(1)))
            rt.Shutdown("test")
            rt = Nothing
            Using c As New SQLiteConnection("Data Source=" & file)
                c.Open()
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "SELECT Level FROM Tank WHERE ID=1"
                    Assert.Equal(42.5, CDbl(cmd.ExecuteScalar()))
                End Using
            End Using
        Finally
            rt?.Shutdown("test")
            SQLiteConnection.ClearAllPools()
            If IO.File.Exists(file) Then IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' A database that cannot be opened when the driver first connects (its folder is not there
    ''' yet) is tried again after the driver's Reconnect Time, so the driver connects once the
    ''' database is there.
    ''' </summary>
    <Fact>
    Public Sub DatabaseDriverConnectsOnceItsDatabaseComesBack()
        Dim folder = Path.Combine(Path.GetTempPath(), "drvB_" & Guid.NewGuid().ToString("N"))
        Dim file = Path.Combine(folder, "late.db")
        Dim rt As ClassDriverInterfaceRuntime = Nothing
        Try
            rt = New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable", "DBProvider", "DatabaseName", "DBServerName", "DBReconnectTime"}, New Object() {"DrvB_DBLate", "Database", True, "SQLite", file, "", 1})
            Dim got As New ConcurrentQueue(Of Object())
            rt.UpdateTagConfigs(Tag(ClassParameter.ParameterSourceType.Database, "DrvB_DBLateTag.Value", "DrvB_DBLate", 0.1, {"Database", 0.1, "Tank", "Level", ClassOASProperties.DBFieldTypes.Double, "ID=1", "", 0}, got), False)
            Assert.True(RunUntil(rt, Function() rt.GetUIStatus() = "error", 5), rt.GetUIStatus())
            Directory.CreateDirectory(folder)
            Assert.True(RunUntil(rt, Function() rt.GetUIStatus() = "connected", 10), rt.GetUIStatus())
        Finally
            rt?.Shutdown("test")
            SQLiteConnection.ClearAllPools()
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Saving the Logix data types where abdt1.xml cannot be written (a folder holds its name)
    ''' fails to the caller instead of returning as if they were saved.
    ''' </summary>
    <Fact>
    Public Sub LogixDataTypesThatCannotBeSavedFailToTheCaller()
        Dim target = Path.Combine(OASSystem.configFilesDir, "abdt1.xml")
        Directory.CreateDirectory(target)
        Try
            Assert.Throws(Of UnauthorizedAccessException)(Sub() Call New ClassLogixTagDataTypes().Serialize())
        Finally
            Directory.Delete(target)
        End Try
    End Sub

    ''' <summary>
    ''' SNMP stays behind its licence: with no SNMP licence the channel sends nothing to the
    ''' (loopback) agent, no good value reaches its tag and a queued write fails.
    ''' </summary>
    <Fact>
    Public Sub SnmpDriverIsRefusedWithoutItsLicence()
        Using agent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim asked As New ConcurrentQueue(Of Byte())
            Dim stopAgent As New Threading.CancellationTokenSource()
            Dim listening = Task.Run(
                Async Function()
                    Do Until stopAgent.IsCancellationRequested
                        asked.Enqueue((Await agent.ReceiveAsync(stopAgent.Token)).Buffer)
                    Loop
                End Function)
            Dim port = CType(agent.Client.LocalEndPoint, IPEndPoint).Port
            Dim rt As New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable", "IPAddress", "SNMP_Port"}, New Object() {"DrvB_SNMP", "SNMP", True, "127.0.0.1", port})
            Dim got As New ConcurrentQueue(Of Object())
            rt.UpdateTagConfigs(Tag(ClassParameter.ParameterSourceType.SNMP, "DrvB_SNMPTag.Value", "DrvB_SNMP", 0.1, {"SNMP", "1.3.6.1.2.1.1.7.0", ClassOASProperties.SNMPValueTypes.Auto, 0.1}, got), False)
            Try
                Assert.False(OASLicense.SNMP_License)
                ' A write as the engine queues it: driver type in slot 0, OID, write type and value in
                ' slots 2-4, the quality delegate in slot 13.
                Dim written As New TaskCompletionSource(Of Boolean)()
                Dim item(18) As Object
                item(0) = "SNMP" : item(2) = "1.3.6.1.2.1.1.7.0" : item(3) = ClassOASProperties.SNMPValueTypes.Integer32 : item(4) = 55
                item(11) = False : item(14) = False
                item(13) = New ModuleCommon.DelegateQualityUpdate(Sub(ok) written.TrySetResult(ok))
                rt.UpdateWriteValues(New Object() {item})
                Assert.True(RunUntil(rt, Function() written.Task.IsCompleted, 5))
                Assert.False(written.Task.Result)
                Assert.DoesNotContain(got, Function(v) CBool(v(1)))
                Assert.Empty(asked)
            Finally
                rt.Shutdown("test")
                stopAgent.Cancel()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' BACnet/IP stays behind its licence: with no BACnet licence the driver opens no endpoint
    ''' (it sends nothing), no good value reaches the tag and a write is refused.
    ''' </summary>
    <Fact>
    Public Sub BACnetDriverIsRefusedWithoutItsLicence()
        Dim rt As New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable", "BACnet_LocalAddress", "BACnet_LocalPort"}, New Object() {"DrvB_BACnet", "BACnet", True, "127.0.0.1", 47809})
        Dim got As New ConcurrentQueue(Of Object())
        rt.UpdateTagConfigs(Tag(ClassParameter.ParameterSourceType.BACnet, "DrvB_BACnetTag.Value", "DrvB_BACnet", 0.5, {"BACnet", 1234, 0, 1, 85, -1, 16, False, 0.5, 0}, got), False)
        Try
            Assert.False(OASLicense.BACnet_License)
            Assert.True(RunUntil(rt, Function() rt.BACnetDriver IsNot Nothing AndAlso rt.GetUIStatus() = "error", 5), rt.GetUIStatus())
            Assert.Null(rt.BACnetDriver.Client)
            Assert.DoesNotContain(got, Function(v) CBool(v(1)))
            ' A write as the engine queues it (device, object type, instance, property, array index,
            ' priority in slots 2-7, value in 18) is refused.
            Dim written As New TaskCompletionSource(Of Boolean)()
            Dim item(18) As Object
            item(0) = "BACnet" : item(1) = "DrvB_BACnetTag.Value" : item(2) = 1234 : item(3) = 0 : item(4) = 1 : item(5) = 85 : item(6) = -1 : item(7) = 16 : item(18) = 5.5
            item(11) = False : item(14) = False
            item(13) = New ModuleCommon.DelegateQualityUpdate(Sub(ok) written.TrySetResult(ok))
            rt.UpdateWriteValues(New Object() {item})
            Assert.True(RunUntil(rt, Function() written.Task.IsCompleted, 5))
            Assert.False(written.Task.Result)
        Finally
            rt.Shutdown("test")
        End Try
    End Sub

    ''' <summary>An HTTP server on loopback answering each request with answer(method, path, body).</summary>
    Friend Shared Function Serve(port As Integer, answer As Func(Of String, String, String, String), token As Threading.CancellationToken) As HttpListener
        Dim http As New HttpListener()
        http.Prefixes.Add("http://127.0.0.1:" & port & "/")
        http.Start()
        Task.Run(Async Function()
                     Do Until token.IsCancellationRequested
                         Dim ctx As HttpListenerContext
                         Try
                             ctx = Await http.GetContextAsync()
                         Catch
                             Exit Do
                         End Try
                         Dim body As String
                         Using rd As New StreamReader(ctx.Request.InputStream)
                             body = rd.ReadToEnd()
                         End Using
                         Dim reply = Text.Encoding.UTF8.GetBytes(answer(ctx.Request.HttpMethod, ctx.Request.Url.PathAndQuery, body))
                         ctx.Response.ContentType = "text/xml"
                         ctx.Response.OutputStream.Write(reply)
                         ctx.Response.Close()
                     Loop
                 End Function)
        Return http
    End Function

    Private Const MTProbe As String =
        "<?xml version=""1.0""?><MTConnectDevices xmlns=""urn:mtconnect.org:MTConnectDevices:2.0""><Header nextSequence=""1""/><Devices>" &
        "<Device id=""d1"" name=""M1"" uuid=""m1""><Components><Axes id=""ax"" name=""Axes""><DataItems><DataItem category=""SAMPLE"" id=""xp"" type=""POSITION"" units=""MILLIMETER""/></DataItems></Axes></Components>" &
        "</Device></Devices></MTConnectDevices>"
    Private Const MTCurrent As String =
        "<?xml version=""1.0""?><MTConnectStreams xmlns=""urn:mtconnect.org:MTConnectStreams:2.0""><Header nextSequence=""42""/><Streams>" &
        "<DeviceStream name=""M1"" uuid=""m1""><ComponentStream component=""Axes"" componentId=""ax""><Samples><Position dataItemId=""xp"" timestamp=""2026-01-02T03:04:06Z"" sequence=""41"">12.5</Position></Samples></ComponentStream>" &
        "</DeviceStream></Streams></MTConnectStreams>"

    ''' <summary>
    ''' MTConnect stays behind its licence: the runtime's driver still reads probe and current
    ''' from a loopback agent (and goes on to sample), but with no MTConnect licence the data
    ''' item's value never reaches the tag.
    ''' </summary>
    <Fact>
    Public Sub MTConnectDriverHoldsTheValueWithoutItsLicence()
        Dim port = EngineFixture.FreePort()
        Dim asked As New ConcurrentQueue(Of String)
        Using stopAgent As New Threading.CancellationTokenSource()
            Dim http = Serve(port, Function(m, p, b)
                                       asked.Enqueue(p)
                                       Return If(p.EndsWith("/probe"), MTProbe, MTCurrent)
                                   End Function, stopAgent.Token)
            Dim rt As New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable", "MTConnect_LiveDataUrl", "MTConnect_AddTagsAutomatically", "Interval"}, New Object() {"DrvB_MT", "MTConnect", True, "http://127.0.0.1:" & port, False, 0.2})
            Dim got As New ConcurrentQueue(Of Object())
            rt.UpdateTagConfigs(Tag(ClassParameter.ParameterSourceType.MTConnect, "DrvB_MTTag.Value", "DrvB_MT", 0.2, {"MTConnect", 0.2, "xp"}, got), False)
            Try
                Assert.False(OASLicense.MTConnect_License)
                Assert.True(RunUntil(rt, Function() asked.Any(Function(p) p.Contains("/sample"))), String.Join(" ", asked))
                Assert.DoesNotContain(got, Function(v) CBool(v(1)))
            Finally
                rt.Shutdown("test")
                stopAgent.Cancel()
                http.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' oBIX client stays behind its licence: with no oBIX licence the runtime does not connect
    ''' to the (loopback) lobby, asks it nothing, and hands its tag a bad-quality update.
    ''' </summary>
    <Fact>
    Public Sub OBIXDriverIsRefusedWithoutItsLicence()
        Dim port = EngineFixture.FreePort()
        Dim asked As New ConcurrentQueue(Of String)
        Using stopServer As New Threading.CancellationTokenSource()
            Dim http = Serve(port, Function(m, p, b)
                                       asked.Enqueue(p)
                                       Return "<obj href=""/obix/""/>"
                                   End Function, stopServer.Token)
            Dim rt As New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable", "oBIX_LobbyUrl"}, New Object() {"DrvB_oBIX", "oBIX", True, "http://127.0.0.1:" & port & "/obix/"})
            Dim got As New ConcurrentQueue(Of Object())
            rt.UpdateTagConfigs(Tag(ClassParameter.ParameterSourceType.oBIX, "DrvB_oBIXTag.Value", "DrvB_oBIX", 0.5, {"oBIX", "/obix/points/temp/"}, got), False)
            Try
                Assert.False(OASLicense.oBIX_License)
                Assert.True(RunUntil(rt, Function() got.Any(), 5))
                RunUntil(rt, Function() False, 1)
                Assert.DoesNotContain(got, Function(v) CBool(v(1)))
                Assert.Empty(asked)
                Assert.NotEqual("ok", rt.GetUIStatus())
            Finally
                rt.Shutdown("test")
                stopServer.Cancel()
                http.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' CAN bus comes in over a serial adapter, and none is here: the runtime tries the named
    ''' port, cannot open it, and holds the tag at bad quality.
    ''' </summary>
    <Fact>
    Public Sub CanBusWithoutItsSerialAdapterHoldsTheTagBad()
        Dim rt As New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable", "SerialPortName"}, New Object() {"DrvB_CAN", "CANBus", True, "/dev/ttyDrvBNone"})
        Dim got As New ConcurrentQueue(Of Object())
        rt.UpdateTagConfigs(Tag(ClassParameter.ParameterSourceType.CANBus, "DrvB_CANTag.Value", "DrvB_CAN", 0.5, {"CANBus", 5, 0, ClassParameterCANBusTag.CANBusBlockTypes.Analog}, got), False)
        Try
            Assert.True(RunUntil(rt, Function() got.Any(), 5))
            Assert.DoesNotContain(got, Function(v) CBool(v(1)))
        Finally
            rt.Shutdown("test")
        End Try
    End Sub

    ''' <summary>
    ''' GPIO needs the board's GPIO chip, and none is here: the driver's controller cannot be
    ''' made, so the tag gets a bad-quality update and no pin is touched.
    ''' </summary>
    <Fact>
    Public Sub GpioWithoutPinsGivesTheTagBadQuality()
        Dim rt As New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable"}, New Object() {"DrvB_GPIO", "GPIO", True})
        Dim got As New ConcurrentQueue(Of Object())
        rt.UpdateTagConfigs(Tag(ClassParameter.ParameterSourceType.GPIO, "DrvB_GPIOTag.Value", "DrvB_GPIO", 0.5, {"GPIO", 17, 0, 0.5}, got), False)
        Try
            Assert.True(RunUntil(rt, Function() got.Any(), 5))
            Assert.DoesNotContain(got, Function(v) CBool(v(1)))
        Finally
            rt.Shutdown("test")
        End Try
    End Sub

    ''' <summary>A certificate for CN=name signed by issuer (self-signed when Nothing): a CA when host is "", else issued for host.</summary>
    Private Shared Function Cert(name As String, issuer As Global.System.Security.Cryptography.X509Certificates.X509Certificate2, host As String) As Global.System.Security.Cryptography.X509Certificates.X509Certificate2
        Dim key = Global.System.Security.Cryptography.RSA.Create(2048)
        Dim req As New Global.System.Security.Cryptography.X509Certificates.CertificateRequest("CN=" & name, key, Global.System.Security.Cryptography.HashAlgorithmName.SHA256, Global.System.Security.Cryptography.RSASignaturePadding.Pkcs1)
        Dim san As New Global.System.Security.Cryptography.X509Certificates.SubjectAlternativeNameBuilder()
        If host = "" Then
            req.CertificateExtensions.Add(New Global.System.Security.Cryptography.X509Certificates.X509BasicConstraintsExtension(True, False, 0, True))
        Else
            If host = "127.0.0.1" Then san.AddIpAddress(IPAddress.Loopback) Else san.AddDnsName(host)
            req.CertificateExtensions.Add(san.Build())
        End If
        If issuer Is Nothing Then Return req.CreateSelfSigned(Date.UtcNow.AddDays(-1), Date.UtcNow.AddDays(1))
        Return Global.System.Security.Cryptography.X509Certificates.RSACertificateExtensions.CopyWithPrivateKey(req.Create(issuer, Date.UtcNow.AddHours(-1), issuer.NotAfter, Guid.NewGuid().ToByteArray()), key)
    End Function

    ''' <summary>
    ''' An MQTT client over TLS whose Server Certificate File holds the broker's issuing authority
    ''' (not in the machine's trusted store) takes a broker certificate that authority issued for
    ''' the address it dials, and refuses one issued for another host name.
    ''' </summary>
    <Fact>
    Public Async Function MqttTlsClientTrustsItsPinnedAuthorityOnlyForTheBrokersName() As Task
        Dim ca = Cert("DrvB CA", Cert("DrvB Root", Nothing, ""), "")
        Dim caFile = Path.Combine(Path.GetTempPath(), "drvB_" & Guid.NewGuid().ToString("N") & ".pem")
        File.WriteAllText(caFile, ca.ExportCertificatePem())
        For Each named In {"127.0.0.1", "broker.example"}
            Dim listener As New TcpListener(IPAddress.Loopback, 0)
            listener.Start()
            Dim accept = listener.AcceptTcpClientAsync()
            Dim rt As New ClassDriverInterfaceRuntime({"Name", "Driver", "Enable", "Connection", "IPAddress", "MQTTPort", "ClientID", "SSL", "CreateCertificate", "ServerCertificateFilePath"},
                                                      New Object() {"DrvB_MQTTS", "MQTT", True, "Ethernet", "127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port, "DrvB_MQTTS", True, True, caFile})
            Try
                Assert.True(RunUntil(rt, Function() accept.IsCompleted))
                ' The broker sends its certificate and the authority; the client sends its MQTT
                ' CONNECT (0x10) only if it takes them, else it closes.
                Dim connectSent As Boolean = False
                accept.Result.ReceiveTimeout = 10000
                Using tls As New Net.Security.SslStream(accept.Result.GetStream())
                    Try
                        Await tls.AuthenticateAsServerAsync(New Net.Security.SslServerAuthenticationOptions With {.ServerCertificateContext = Net.Security.SslStreamCertificateContext.Create(Cert(named, ca, named), New Global.System.Security.Cryptography.X509Certificates.X509Certificate2Collection(ca), True)})
                        connectSent = (tls.ReadByte() = &H10)
                    Catch ex As Exception
                    End Try
                End Using
                Assert.Equal(named = "127.0.0.1", connectSent)
            Finally
                rt.Shutdown("test")
                listener.Stop()
            End Try
        Next
    End Function

End Class
