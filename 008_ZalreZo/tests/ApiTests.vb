Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Text
Imports BrilaRel.OASTCP
Imports MQTTnet
Imports Newtonsoft.Json
Imports Xunit
Imports ZalreZo

''' <summary>
''' The engine's APIs, run in this process by EngineFixture: the binary TCP API through the
''' engine's own remote-node client (OASNetwork.SecureDirectWCFOPCSystems over part 003's
''' OASTCPClient), the REST API, the MQTT broker, oBIX and OPC UA servers.
''' </summary>
<Collection("Engine")>
Public Class ApiTests
    Implements IClassFixture(Of EngineFixture)

    Public Sub New()
        ' The ports must be this engine's own, not another process's (another test run on this machine).
        Assert.False(OASNetwork.SystemErrorPrimaryServerStart, OASNetwork.SystemErrorPrimaryServerStartMsg)
        Assert.True(EngineFixture.WaitFor(Function() EngineFixture.PortOpen(OASNetwork.TCPPortNumber) AndAlso EngineFixture.PortOpen(ModuleCommon.RESTWebPortNumber), 90))
    End Sub

    Private Shared ReadOnly Property Node As String
        Get
            Return "127.0.0.1:" & OASNetwork.TCPPortNumber
        End Get
    End Property
    Private Shared ReadOnly Property Rest As String
        Get
            Return "http://127.0.0.1:" & ModuleCommon.RESTWebPortNumber & "/ZALTAREN/v2/"
        End Get
    End Property

    ''' <summary>A user of the Admin group and the credential the engine stores for it, which a binary API caller presents.</summary>
    Private Shared Function AdminCredential() As String
        OASSecurity.Securities.SetAdminUser("apitcp", "ApiTcp1")
        Return OASSecurity.Securities.GetEncryptedPasswordForUser("apitcp")
    End Function

    Private Shared Function Tcp(command As String, ParamArray args() As Object) As Object()
        Return ClassByteConvert.FromByte(OASNetwork.SecureDirectWCFOPCSystems(Node, "", ClassByteConvert.ToByte(New Object() {1, command, args})))
    End Function

    Private Shared Function AddTag(name As String) As String
        Return OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Value", name & ",Value,5"}, Nothing, False, False, True, "")(0)
    End Function

    Private Shared Function EngineLog() As String
        Dim sb As New StringBuilder()
        For Each f In Directory.GetFiles(Path.Combine(AppContext.BaseDirectory, "Log"), "OASErrors-*.txt")
            sb.Append(File.ReadAllText(f))
        Next
        Return sb.ToString()
    End Function

    <Fact>
    Public Sub TcpApiWritesAndReadsTagValuesAndProperties()
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_InRuntime, 60))
        Dim pw = AdminCredential()
        Assert.Equal("Success", AddTag("ApiTcp1"))
        Assert.Equal(New Object() {"Success"}, Tcp("SecureWriteTagValues", 1, "apitcp", pw, New String() {"ApiTcp1.Value"}, New Object() {42.5}, False))
        Dim read As Object() = Nothing
        Assert.True(EngineFixture.WaitFor(Function()
                                                read = Tcp("SyncReadTags", 1, "apitcp", pw, New String() {"ApiTcp1.Value"}, False)
                                                Return read(0).Equals("Success") AndAlso Equals(CType(read(1), Object())(0), 42.5)
                                            End Function, 10), JsonConvert.SerializeObject(read))
        Assert.Equal("Success", CStr(Tcp("SecureSetTag_Parameter_Values", 1, "apitcp", pw, New String() {"Value"}, New String() {"Description"}, New Object() {"set over tcp"}, "ApiTcp1", "", 1)(0)))
        Assert.Contains("set over tcp", JsonConvert.SerializeObject(Tcp("SecureGetTag_Parameter_Values", 1, "apitcp", pw, "Value", "ApiTcp1", "", 1)))
        Assert.Contains("set over tcp", JsonConvert.SerializeObject(Tcp("SecureGetTagProperties", 1, "apitcp", pw, Nothing, Nothing, New String() {"ApiTcp1"}, True)))
    End Sub

    ''' <summary>The tags-and-parameters reply opens with "Success" and then the number of tags it lists.</summary>
    <Fact>
    Public Sub TagsAndParametersReplyStartsWithSuccessAndTheTagCount()
        Dim pw = AdminCredential()
        Assert.Equal("Success", AddTag("ApiGtp1"))
        Dim reply = OASTags.localGetTagsAndParameters("apitcp", pw, New Object() {1, "", New String() {"Tag"}}, True)
        Assert.Equal("Success", CStr(reply(0)))
        Assert.Equal(reply.Length - 2, CInt(reply(1)))
        Assert.Contains(CObj("ApiGtp1"), reply)
    End Sub

    ''' <summary>A set by property name takes a Value property whose own name has an underscore (Total_Enable).</summary>
    <Fact>
    Public Sub SetTagPropertiesTakesAnUnderscoredValueProperty()
        Dim pw = AdminCredential()
        Assert.Equal("Success", AddTag("ApiTotal1"))
        Assert.Equal("Success", OASTags.OrganizeSetTagProperties("apitcp", pw, New String() {"Total_Enable"}, New Object() {True}, "ApiTotal1", Date.Now)(0))
        Assert.True(EngineFixture.WaitFor(Function() CType(OASTags.m_Tags("ApiTotal1"), ClassTag).Value.Total_Enable, 10))
    End Sub

    <Fact>
    Public Sub TcpApiRefusesBadCredentialsUnknownCommandsAndWrongSeal()
        Dim pw = AdminCredential()
        Assert.Equal("Success", AddTag("ApiTcp2"))
        Assert.Contains("Invalid Security Access", CStr(Tcp("SyncReadTags", 1, "", "", New String() {"ApiTcp2.Value"}, False)(1)))
        Assert.Contains("Invalid Security Access", CStr(Tcp("SyncReadTags", 1, "apitcp", pw & "0", New String() {"ApiTcp2.Value"}, False)(1)))
        Assert.Equal(New Object() {"Error", "Unknown command NoSuchCommand"}, Tcp("NoSuchCommand", 1))

        ' A classic request sealed under another value than the connection's A,B is not run.
        Dim client As New OASTCPClient()
        client.Connect("127.0.0.1", OASNetwork.TCPPortNumber)
        Try
            Dim ver As New MemoryStream()
            ProtoBuf.Serializer.Serialize(ver, 6)
            client.SecureBrilaRel(Packet(300, ver.ToArray()), "", "", False)
            Dim classic As New MemoryStream()
            ProtoBuf.Serializer.Serialize(classic, New BrilaRel.Classic_Wrapped With {.Version = 1, .DataBytes = ClassByteConvert.ToByte(New Object() {1, "SecureWriteTagValues", New Object() {1, "apitcp", pw, New String() {"ApiTcp2.Value"}, New Object() {99}, False}})})
            Dim sealedWrong = BrilaRel.ABFunctions.ConfigPack(BrilaRel.ABFunctions.ComputeABAsString("other", "x"), client.BaseInstanceID(), classic.ToArray())
            Assert.Empty(client.SecureBrilaRel(Packet(FENREVELCommands.ClassicWrap, sealedWrong), "", "", False))
        Finally
            client.Close()
        End Try
        Threading.Thread.Sleep(1500)
        Assert.Equal(CObj(5.0), CType(Tcp("SyncReadTags", 1, "apitcp", pw, New String() {"ApiTcp2.Value"}, False)(1), Object())(0))
    End Sub

    Private Shared Function Packet(command As Integer, data As Byte()) As Byte()
        Dim ms As New MemoryStream()
        ProtoBuf.Serializer.Serialize(ms, New BrilaRel.OASPacket With {.Version = 1, .CommandNumber = command, .DataAsBytes = data})
        Return ms.ToArray()
    End Function

    ''' <summary>An admin made as createadmin makes one signs in over REST with its password, not with another, and browses a network node as itself.</summary>
    <Fact>
    Public Async Function RestSignInTakesTheStoredPassword() As Task
        OASSecurity.Securities.SetAdminUser("apisignin", "SignIn1")
        Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
            Dim ok = Await http.PostAsync(Rest & "authenticate", New StringContent("{""username"":""apisignin"",""password"":""SignIn1""}", Encoding.UTF8, "application/json"))
            Dim body = Await ok.Content.ReadAsStringAsync()
            Assert.True(ok.StatusCode = HttpStatusCode.OK, body)
            Dim data = Newtonsoft.Json.Linq.JObject.Parse(body)("data")
            Assert.False(String.IsNullOrEmpty(CStr(data("token"))))
            ' A network node's call runs as the signed-in user (sent as the value the engine stores for it).
            http.DefaultRequestHeaders.Add("clientid", CStr(data("clientid")))
            http.DefaultRequestHeaders.Add("token", CStr(data("token")))
            Assert.Contains("""Ramp""", Await http.GetStringAsync(Rest & "tagbrowse?networknode=" & Node))
            Dim wrong = Await http.PostAsync(Rest & "authenticate", New StringContent("{""username"":""apisignin"",""password"":""SignIn2""}", Encoding.UTF8, "application/json"))
            Assert.Equal(HttpStatusCode.Unauthorized, wrong.StatusCode)
        End Using
    End Function

    ''' <summary>
    ''' The default (anonymous) REST session has a blank user name: refused (401, empty body) unless
    ''' the Default security group allows it, which an admin sets through the TCP API.
    ''' </summary>
    <Fact>
    Public Async Function RestTagEndpointsFollowTheDefaultGroup() As Task
        Dim pw = AdminCredential()
        ' Whatever another test left, the Default group starts closed.
        Assert.Equal("Success", CStr(Tcp("SecureSetSecurity_Parameter_Values", 1, "apitcp", pw, New String() {"EnableAll"}, New Object() {False}, "Default")(0)))
        Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
            Dim a = Await http.PostAsync(Rest & "authenticate", New StringContent("{""username"":"""",""password"":""""}", Encoding.UTF8, "application/json"))
            Dim j = Newtonsoft.Json.Linq.JObject.Parse(Await a.Content.ReadAsStringAsync())
            http.DefaultRequestHeaders.Add("clientid", CStr(j("data")("clientid")))
            http.DefaultRequestHeaders.Add("token", CStr(j("data")("token")))
            Dim body = New StringContent("{""Value"":{""Source"":""Value""}}", Encoding.UTF8, "application/json")
            Dim refused = Await http.PostAsync(Rest & "tag/ApiRest", body)
            Assert.Equal(HttpStatusCode.Unauthorized, refused.StatusCode)
            Assert.Equal("", Await refused.Content.ReadAsStringAsync())

            Assert.Equal("Success", CStr(Tcp("SecureSetSecurity_Parameter_Values", 1, "apitcp", pw, New String() {"EnableAll"}, New Object() {True}, "Default")(0)))
            Try
                Dim created = Await http.PostAsync(Rest & "tag/ApiRest", New StringContent("{""Value"":{""Source"":""Value""}}", Encoding.UTF8, "application/json"))
                Assert.Contains("CREATE COMPLETE", Await created.Content.ReadAsStringAsync())
                ' The options of a network node come through the binary TCP API.
                Dim remote = Await http.GetAsync(Rest & "options?networknode=" & Node)
                Dim remoteBody = Await remote.Content.ReadAsStringAsync()
                Assert.True(remote.StatusCode = HttpStatusCode.OK, remote.StatusCode.ToString() & " " & remoteBody)
                Assert.Contains("Load_Default_Tag_Configuration", remoteBody)
            Finally
                Assert.Equal("Success", CStr(Tcp("SecureSetSecurity_Parameter_Values", 1, "apitcp", pw, New String() {"EnableAll"}, New Object() {False}, "Default")(0)))
            End Try
        End Using
    End Function

    ''' <summary>Before security is set up (no user yet), a write is refused also for a tag that the Default group lists as writable.</summary>
    <Fact>
    Public Sub WriteBeforeSecuritySetUpIsRefusedForAnIncludedTag()
        Dim old = OASSecurity.Securities
        OASSecurity.Securities = New ClassSecurities
        Try
            Dim defaultGroup = OASSecurity.Securities.GetSecurity("Default")
            defaultGroup.WriteTagsDisableAll = True
            defaultGroup.WriteTagsIncludeList = {"ApiTcp1.Value"}
            Dim tags = {"ApiTcp1.Value"}, values = New Object() {1.0}
            OASSecurity.Securities.CheckWriteTags("", "", "", tags, values, False)
            Assert.Empty(tags)
        Finally
            OASSecurity.Securities = old
        End Try
    End Sub

    ''' <summary>The broker takes a client's connection; tag reads and writes through it are behind the MQTT licence.</summary>
    <Fact>
    Public Async Function MqttBrokerRefusesTagTrafficWithoutLicence() As Task
        Assert.Equal("Success", AddTag("ApiMqtt1"))
        Dim mq = New MqttClientFactory().CreateMqttClient()
        Dim connected = Await mq.ConnectAsync(New MqttClientOptionsBuilder().WithTcpServer("127.0.0.1", ModuleCommon.OASMQTTBrokerPortNumber).WithClientId("apitest").Build())
        Assert.Equal(MQTTnet.MqttClientConnectResultCode.Success, connected.ResultCode)
        Await mq.SubscribeAsync("ApiMqtt1")
        Await mq.PublishStringAsync("ApiMqtt1", "7")
        Assert.True(EngineFixture.WaitFor(Function() EngineLog().Contains("MQTT License Disabled, cannot write to Tags without a license."), 10))
        Assert.Equal(CObj(5.0), OASTags.localGetTag_Parameter_Value("Value", "Value", "ApiMqtt1", "", True)(1))
        Await mq.DisconnectAsync()
    End Function

    ''' <summary>oBIX server, once enabled, answers on its port; without the oBIX licence with a permission error. OPC UA server: refused at start-up by the SDK licence.</summary>
    <Fact>
    Public Async Function ObixAndOpcUaServersShowTheirLicenceRefusal() As Task
        Dim port = 58840
        ModuleCommon.oBIXServerEnable = True
        ModuleCommon.oBIXServerPortNumber = port
        ModuleCommon.oBIXServerSSLPortNumber = 0
        oBIXServer.ObixServerHost.Start()
        Try
            Using http As New HttpClient()
                Dim body = Await http.GetStringAsync("http://127.0.0.1:" & port & "/obix/")
                Assert.Contains("obix:PermissionErr", body)
                Assert.Contains("oBIX is not licensed", body)
            End Using
        Finally
            oBIXServer.ObixServerHost.Stop()
            ModuleCommon.oBIXServerEnable = False
        End Try
        Assert.Contains("The licence 'License.lic' is not embedded", EngineLog())
        Using c As New TcpClient()
            Assert.ThrowsAny(Of SocketException)(Sub() c.Connect(IPAddress.Loopback, 58728))
        End Using
    End Function
    ''' <summary>A tag name with a plus sign, sent encoded in the REST route, makes the tag of that very name.</summary>
    <Fact>
    Public Async Function RestTagRouteKeepsAPlusSign() As Task
        OASSecurity.Securities.SetAdminUser("apiplus", "ApiPlus1")
        Using http As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}
            Dim a = Await http.PostAsync(Rest & "authenticate", New StringContent("{""username"":""apiplus"",""password"":""ApiPlus1""}", Encoding.UTF8, "application/json"))
            Dim data = Newtonsoft.Json.Linq.JObject.Parse(Await a.Content.ReadAsStringAsync())("data")
            http.DefaultRequestHeaders.Add("clientid", CStr(data("clientid")))
            http.DefaultRequestHeaders.Add("token", CStr(data("token")))
            Dim created = Await http.PostAsync(Rest & "tag/ApiPlus%2BOne", New StringContent("{""Value"":{""Source"":""Value""}}", Encoding.UTF8, "application/json"))
            Assert.Contains("CREATE COMPLETE", Await created.Content.ReadAsStringAsync())
            Assert.True(EngineFixture.WaitFor(Function()
                                                  SyncLock OASTags.m_Tags
                                                      Return OASTags.m_Tags.ContainsKey("ApiPlus+One")
                                                  End SyncLock
                                              End Function, 10))
        End Using
    End Function

    ''' <summary>UDP broadcast, set up by an admin through the TCP API, sends a tag's value to a client's loopback port (a framed datagram: header version 1, 32+ byte header).</summary>
    <Fact>
    Public Sub UdpBroadcastSendsTagValuesToItsClients()
        Dim pw = AdminCredential()
        Assert.Equal("Success", AddTag("ApiUdp1"))
        Using client As New UdpClient(New IPEndPoint(IPAddress.Loopback, 58851))
            client.Client.ReceiveTimeout = 10000
            Assert.Equal("Success", CStr(Tcp("SecureSetUDPBroadcastProperties", 1, "apitcp", pw, New String() {"UDPSendAllTags", "UDPTagsToSend", "ClientIPsAndPorts", "UDPBroadcastRate", "EnableUDPBroadcast"}, New Object() {False, New String() {"ApiUdp1.Value"}, New Object() {New String() {"127.0.0.1"}, New Integer() {58851}}, 0.5, True})(0)))
            Try
                Tcp("SecureWriteTagValues", 1, "apitcp", pw, New String() {"ApiUdp1.Value"}, New Object() {77.0}, False)
                Dim from As IPEndPoint = Nothing
                Dim datagram = client.Receive(from)
                Assert.Equal(1, BitConverter.ToInt32(datagram, 0))
                Assert.True(BitConverter.ToInt32(datagram, 4) >= 32)
            Finally
                Tcp("SecureSetUDPBroadcastProperties", 1, "apitcp", pw, New String() {"EnableUDPBroadcast", "ClientIPsAndPorts"}, New Object() {False, New Object() {New String() {}, New Integer() {}}})
            End Try
        End Using
    End Sub

    ''' <summary>A broadcast sender bound to an adapter closes that socket when the adapter changes, so its address and port are free again.</summary>
    <Fact>
    Public Sub UdpSenderFreesItsAdapterPortWhenTheAdapterChanges()
        Dim port = EngineFixture.FreePort()
        Using client As New UdpClient(New IPEndPoint(IPAddress.Parse("127.0.0.3"), port))
            client.Client.ReceiveTimeout = 10000
            Dim sender As New ClassUDPSender("127.0.0.3", port)
            Dim from As IPEndPoint = Nothing
            sender.SendNewMessage({1}, 0, "127.0.0.1")
            client.Receive(from)
            sender.SendNewMessage({2}, 0, "127.0.0.2")
            client.Receive(from)
            Assert.Equal("127.0.0.2", from.Address.ToString())
            ' Binds only once the first adapter's socket is closed.
            Using New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
            End Using
        End Using
    End Sub

    ''' <summary>A history request with custom fields, sent through the TCP API, is queued and answered Success.</summary>
    <Fact>
    Public Sub HistoryRequestsWithCustomFieldsAreAnsweredSuccess()
        Dim pw = AdminCredential()
        For Each request In {"HistoryChartDataWithCustomFields", "HistoryAlarmDataWithCustomFields"}
            Assert.Equal(request & ": Success", request & ": " & CStr(Tcp("SecureSetOPCSystemsObject", 1, "apitcp", pw, request, New Object() {1, Guid.NewGuid().ToString()})(0)))
        Next
    End Sub
End Class
