Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports NModbus
Imports Xunit
Imports ZalreZo

''' <summary>
''' Drivers (jobs 17-26) on the engine started in this process (EngineFixture: licence scanned, runtime
''' on). A driver interface is set through the config queue that OASDrivers.localSetDriverInterfaceProperties
''' fills and the engine's value loop drains, a tag is handed to ClassDriverInterfacesAll the way
''' OASDrivers.AddDriverInterfaceTags hands it, and ClassDriverInterfacesAll builds and polls the runtime.
''' Without a licence file the licence-gated drivers (Modbus, AB) refuse to read once the licence is scanned.
''' </summary>
<Collection("Engine")>
Public Class DriverTestsA
    Implements IClassFixture(Of EngineFixture)

    Public Sub New()
        Assert.True(Running())
    End Sub

    ''' <summary>Waits until runtime is on and past its start delay.</summary>
    Private Shared Function Running() As Boolean
        Return EngineFixture.WaitFor(Function() OASDrivers.m_DriverInterfacesRuntimeAll.Runtime AndAlso Not OASRuntime.m_FullyStopped AndAlso OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60)
    End Function

    ''' <summary>Values the runtime hands to a tag's update delegate.</summary>
    Private Class TagSink
        Friend ReadOnly Values As New BlockingCollection(Of Object())
        Friend Sub Update(raw As Object(), ts As Date, quality As Boolean, tsOnly As Boolean)
            Values.Add({If(raw Is Nothing, Nothing, raw(0)), quality, raw})
        End Sub
    End Class

    ''' <summary>Adds a driver interface through the engine's config queue; the configuration screens send the driver's Name among its properties.</summary>
    Private Shared Function AddDriver(name As String, names As String(), values As Object()) As String()
        Return OASDrivers.localSetDriverInterfaceProperties({True, {"Name"}.Concat(names).ToArray(), {CObj(name)}.Concat(values).ToArray()}, 2, name)
    End Function

    Private Shared Sub RemoveDriver(name As String)
        OASDrivers.localRemoveDriverInterface(name)
    End Sub

    Private Shared Sub AddTag(tag As ClassDriverInterfaceTagAndDelegate, sink As TagSink)
        tag.DelegateForValueUpdate = AddressOf sink.Update
        SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable
            DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable(tag.FullTagPath) = tag
        End SyncLock
        DriverInterfaceManager.Instance.ADriverInterfaceTagChanged = True
    End Sub

    Private Shared Function NextValue(sink As TagSink, want As Func(Of Object(), Boolean), Optional seconds As Integer = 20) As Object()
        Dim item As Object() = Nothing
        Dim sw = Stopwatch.StartNew()
        Do While sw.Elapsed.TotalSeconds < seconds
            If sink.Values.TryTake(item, 500) AndAlso want(item) Then Return item
        Loop
        Return item
    End Function

    ''' <summary>True when no good value reaches the tag within the given seconds.</summary>
    Private Shared Function NoGoodValue(sink As TagSink, seconds As Integer) As Boolean
        Dim v = NextValue(sink, Function(x) CBool(x(1)), seconds)
        Return v Is Nothing OrElse Not CBool(v(1))
    End Function

    <Fact>
    Public Sub ModbusMasterIsRefusedWithoutAModbusLicence()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim factory As New ModbusFactory()
        Dim slave = factory.CreateSlave(3, New NModbus.Data.SlaveDataStore)
        Dim network = factory.CreateSlaveNetwork(listener)
        network.AddSlave(slave)
        network.ListenAsync()
        slave.DataStore.HoldingRegisters.WritePoints(10, {4321US})
        Try
            Assert.Equal("Success", AddDriver("DrvA_Modbus", {"Driver", "Connection", "ModbusType", "ModbusEthernetType", "IPAddress", "TCPPortNumber", "Enable"},
                              {"Modbus", "Ethernet", "Master", "TCP", "127.0.0.1", port, True})(0))
            Dim sink As New TagSink
            ' Modbus tag details as AddDriverInterfaceTags builds them: source, device, memory, address (the tag's, one-based), type, string words, max words, rate, zero-based device, word swap, byte swap.
            AddTag(New ClassDriverInterfaceTagAndDelegate(ClassParameter.ParameterSourceType.Modbus, "DrvA.Reg.Value", "DrvA_Modbus", 0.1,
                   {ClassParameter.ParameterSourceType.Modbus, 3, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, 11, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 0.1, True, False, False}), sink)
            ' The scanned licence holds no Modbus: the driver raises its licence error and never polls the slave.
            Assert.False(OASLicense.Modbus_License)
            Assert.True(EngineFixture.WaitFor(Function() OASLogs.HasActiveSystemError("Modbus", "DrvA_Modbus"), 20))
            Assert.True(NoGoodValue(sink, 3))
        Finally
            RemoveDriver("DrvA_Modbus")
            network.Dispose()
        End Try
    End Sub
    <Fact>
    Public Async Function ABSmartIsRefusedWithoutAnABLicence() As Task
        ' The controller (stubs/plctag) knows a tag once it is written: part 004's write engine puts it there.
        Dim cfg As New EvviRen.PlcConnectionConfig With {.IpAddress = "127.0.0.1", .ProcessorType = EvviRen.ProcessorType.LGX, .Backplane = 1, .CpuSlot = 0}
        Dim channel As New EvviRen.PlcChannel(cfg)
        Using writer As New EvviRen.PlcWriteEngine(cfg, channel)
            Assert.True((Await writer.WriteTag("DrvA_Count", 4711, EvviRen.PlcDataType.DINT)).Success)
        End Using
        channel.Dispose()
        Try
            Assert.Equal("Success", AddDriver("DrvA_ABSmart", {"Driver", "Connection", "IPAddress", "ABLogixProcessorType", "Enable"},
                              {"ABSmart", "Ethernet", "127.0.0.1", "ControlLogix", True})(0))
            Dim sink As New TagSink
            ' AB tag details as AddDriverInterfaceTags builds them: source, AB data type, address, rate, array length, tag data type.
            AddTag(New ClassDriverInterfaceTagAndDelegate(ClassParameter.ParameterSourceType.ABSmart, "DrvA.Count.Value", "DrvA_ABSmart", 0.1,
                   {ClassParameter.ParameterSourceType.ABSmart, ClassOASProperties.ABLogixDataTypes.DINT, "DrvA_Count", 0.1, 1, ClassOASProperties.DataTypeTypes.IntegerNumber}), sink)
            ' The channel connects to the controller, but with neither AB licence it drops what it reads.
            Assert.False(OASLicense.ABLogix_License Or OASLicense.ABSmart_License)
            Dim all = OASDrivers.m_DriverInterfacesRuntimeAll
            Assert.True(EngineFixture.WaitFor(Function() all.GetDriverRuntime("DrvA_ABSmart")?.GetUIStatus() = "ok", 20))
            Assert.True(NoGoodValue(sink, 3))
        Finally
            RemoveDriver("DrvA_ABSmart")
        End Try
    End Function
    <Fact>
    Public Sub ABLogixThroughASCommIsRefusedWithoutAnABLogixLicence()
        ' The stand-in controller holds what was written under its route path (IP, backplane, slot).
        Dim device As New AutomatedSolutions.ASCommStd.AB.Logix.Device("127.0.0.1,1,0")
        Dim group As New AutomatedSolutions.ASCommStd.AB.Logix.Group(False, 1000)
        Dim item As New AutomatedSolutions.ASCommStd.AB.Logix.Item("Level", "DrvA_Level")
        device.Groups.Add(group)
        group.Items.Add(item)
        item.Write(77)
        Try
            Assert.Equal("Success", AddDriver("DrvA_ABLogix", {"Driver", "Connection", "IPAddress", "ABLogixProcessorType", "Enable"},
                              {"ABLogix", "Ethernet", "127.0.0.1,1,0", "ControlLogix", True})(0))
            Dim sink As New TagSink
            AddTag(New ClassDriverInterfaceTagAndDelegate(ClassParameter.ParameterSourceType.ABLogix, "DrvA.Level.Value", "DrvA_ABLogix", 0.1,
                   {ClassParameter.ParameterSourceType.ABLogix, ClassOASProperties.ABLogixDataTypes.DINT, "DrvA_Level", 0.1, 1, ClassOASProperties.DataTypeTypes.IntegerNumber}), sink)
            Assert.False(OASLicense.ABLogix_License)
            Assert.True(EngineFixture.WaitFor(Function() OASLogs.HasActiveSystemError("ABLogix", "DrvA_ABLogix"), 20))
            Assert.True(NoGoodValue(sink, 3))
        Finally
            RemoveDriver("DrvA_ABLogix")
        End Try
    End Sub
    <Fact>
    Public Async Function MqttClientSubscribesAtTheLoopbackBrokerButUnlicensedDropsTheValues() As Task
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim broker = New MQTTnet.Server.MqttServerFactory().CreateMqttServer(New MQTTnet.Server.MqttServerOptionsBuilder().WithDefaultEndpoint().WithDefaultEndpointPort(port).Build())
        Dim subscribed As New TaskCompletionSource(Of String)
        AddHandler broker.ClientSubscribedTopicAsync, Function(e)
                                                          subscribed.TrySetResult(e.ClientId & " " & e.TopicFilter.Topic)
                                                          Return Task.CompletedTask
                                                      End Function
        Await broker.StartAsync()
        Await broker.InjectApplicationMessage(New MQTTnet.Server.InjectedMqttApplicationMessage(
            New MQTTnet.MqttApplicationMessageBuilder().WithTopic("drva/line1/temp").WithPayload("21.5").WithRetainFlag().Build()))
        Try
            Assert.Equal("Success", AddDriver("DrvA_MQTT", {"Driver", "Connection", "IPAddress", "MQTTPort", "ClientID", "Enable"},
                              {"MQTT", "Ethernet", "127.0.0.1", port, "DrvA_MQTT_Client", True})(0))
            Dim sink As New TagSink
            ' MQTT tag details as AddDriverInterfaceTags builds them: source, QoS, topic, rate, read only, topic timeout, time stamp, quality, write only.
            AddTag(New ClassDriverInterfaceTagAndDelegate(ClassParameter.ParameterSourceType.MQTT, "DrvA.Temp.Value", "DrvA_MQTT", 0.1,
                   {ClassParameter.ParameterSourceType.MQTT, 0, "drva/line1/temp", 0.1, True, 0, False, False, False}), sink)
            ' The driver connects under its client ID and subscribes the tag's topic ...
            Assert.Same(subscribed.Task, Await Task.WhenAny(subscribed.Task, Task.Delay(20000)))
            Assert.Equal("DrvA_MQTT_Client drva/line1/temp", subscribed.Task.Result)
            ' ... but without the MQTT licence the channel drops what it receives: the retained value never reaches the tag.
            Assert.False(OASLicense.MQTT_License)
            Assert.True(NoGoodValue(sink, 3))
        Finally
            RemoveDriver("DrvA_MQTT")
            broker.Dispose()
        End Try
    End Function
    <Fact>
    Public Async Function MqttClientSetsItsCommBadTagWhenRemoved() As Task
        ' A local tag takes the client's communication state (Comm_Bad): False while connected, True once the driver is removed.
        Assert.Equal("Success", OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Value", "DrvA_MqttCommBad,Value,5"}, Nothing, False, False, True, "")(0))
        Dim commBad = Function() CBool(OASTags.localGetTag_Parameter_Value("Value", "Value", "DrvA_MqttCommBad", "", True)(1))
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim broker = New MQTTnet.Server.MqttServerFactory().CreateMqttServer(New MQTTnet.Server.MqttServerOptionsBuilder().WithDefaultEndpoint().WithDefaultEndpointPort(port).Build())
        Await broker.StartAsync()
        Try
            Assert.Equal("Success", AddDriver("DrvA_MQTTComm", {"Driver", "Connection", "IPAddress", "MQTTPort", "ClientID", "Comm_Bad", "Comm_BadTag", "Enable"},
                              {"MQTT", "Ethernet", "127.0.0.1", port, "DrvA_MQTTComm_Client", True, "DrvA_MqttCommBad.Value", True})(0))
            Assert.True(EngineFixture.WaitFor(Function() Not commBad(), 20))
            RemoveDriver("DrvA_MQTTComm")
            Assert.True(EngineFixture.WaitFor(commBad, 20))
        Finally
            RemoveDriver("DrvA_MQTTComm")
            broker.Dispose()
        End Try
    End Function
    ''' <summary>A private member of a driver's runtime, as its scans leave it.</summary>
    Private Shared Function RuntimeField(name As String, field As String) As Object
        Dim rt = OASDrivers.m_DriverInterfacesRuntimeAll.GetDriverRuntime(name)
        Return If(rt Is Nothing, Nothing, GetType(ClassDriverInterfaceRuntime).GetField(field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(rt))
    End Function
    <Fact>
    Public Async Function SparkplugBEdgeNodeCachesOnlyItsTagMetricsForData() As Task
        Dim port = EngineFixture.FreePort()
        Dim broker = New MQTTnet.Server.MqttServerFactory().CreateMqttServer(New MQTTnet.Server.MqttServerOptionsBuilder().WithDefaultEndpoint().WithDefaultEndpointPort(port).Build())
        Await broker.StartAsync()
        ' The host application is online (retained 3.0 STATE), so the edge node births its host tag.
        Await broker.InjectApplicationMessage(New MQTTnet.Server.InjectedMqttApplicationMessage(
            New MQTTnet.MqttApplicationMessageBuilder().WithTopic("spBv1.0/STATE/DrvA_Host").WithPayload("{""online"":true,""timestamp"":1}").WithRetainFlag().Build()))
        Try
            Assert.Equal("Success", OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Value,Value - SpB Host Group ID,Value - SpB Host Edge Node ID,Value - SpB Host Metric Name", "DrvA_SpBLevel,Value,5,DrvAEG,DrvAEN,Level"}, Nothing, False, False, True, "")(0))
            Assert.Equal("Success", AddDriver("DrvA_SpBEdge", {"Driver", "Connection", "IPAddress", "MQTTPort", "ClientID", "SpBMode", "SpBSCADAHostID", "Publish_SpB_Group_ID_Filter", "Publish_SpB_Edge_Node_ID_Filter", "Enable"},
                              {"SparkplugB", "Ethernet", "127.0.0.1", port, "DrvA_SpBEdge_Client", "Edge Node", "DrvA_Host", "DrvAEG", "DrvAEN", True})(0))
            ' The node birth caches the metric list that DATA and later births reuse: bdSeq and Rebirth belong to the birth only.
            Dim cached As SpBTopicToPublish = Nothing
            Assert.True(EngineFixture.WaitFor(Function()
                                                  Try
                                                      cached = CType(RuntimeField("DrvA_SpBEdge", "m_SpBTopics_To_Publish"), Dictionary(Of String, Object)).Values.OfType(Of SpBTopicToPublish).FirstOrDefault(Function(t) t.Metrics IsNot Nothing)
                                                  Catch ex As Exception
                                                  End Try
                                                  Return cached IsNot Nothing
                                              End Function, 30))
            Assert.Equal({"Level"}, cached.Metrics.Select(Function(m) m.Name))
        Finally
            RemoveDriver("DrvA_SpBEdge")
            broker.Dispose()
        End Try
    End Function
    <Fact>
    Public Async Function SparkplugBHostOffersABirthsMetricAsATagWithoutHostValues() As Task
        Dim port = EngineFixture.FreePort()
        Dim broker = New MQTTnet.Server.MqttServerFactory().CreateMqttServer(New MQTTnet.Server.MqttServerOptionsBuilder().WithDefaultEndpoint().WithDefaultEndpointPort(port).Build())
        Dim subscribed As New TaskCompletionSource(Of Boolean)
        AddHandler broker.ClientSubscribedTopicAsync, Function(e)
                                                          If e.TopicFilter.Topic = "spBv1.0/#" Then subscribed.TrySetResult(True)
                                                          Return Task.CompletedTask
                                                      End Function
        Await broker.StartAsync()
        Try
            Assert.Equal("Success", AddDriver("DrvA_SpBHost", {"Driver", "Connection", "IPAddress", "MQTTPort", "ClientID", "SpBSCADAHostID", "Enable"},
                              {"SparkplugB", "Ethernet", "127.0.0.1", port, "DrvA_SpBHost_Client", "DrvA_HostApp", True})(0))
            Assert.Same(subscribed.Task, Await Task.WhenAny(subscribed.Task, Task.Delay(20000)))
            ' A remote node's birth with one metric: the driver queues it as a tag to add.
            Dim birth As New Com.Cirruslink.Sparkplug.Protobuf.Payload With {.Seq = 0}
            birth.Metrics.Add(New Com.Cirruslink.Sparkplug.Protobuf.Payload.Types.Metric With {.Name = "Temp", .Datatype = 10, .DoubleValue = 21.5})
            Await broker.InjectApplicationMessage(New MQTTnet.Server.InjectedMqttApplicationMessage(
                New MQTTnet.MqttApplicationMessageBuilder().WithTopic("spBv1.0/DrvAG/NBIRTH/DrvAN").WithPayload(Google.Protobuf.MessageExtensions.ToByteArray(birth)).Build()))
            Dim rows As Object() = Nothing, guid As String = ""
            Assert.True(EngineFixture.WaitFor(Function()
                                                  rows = CType(RuntimeField("DrvA_SpBHost", "m_MQTTChannel"), ClassMQTTChannel_45)?.GetTagsToAdd(Date.UtcNow, guid)
                                                  Return rows IsNot Nothing AndAlso rows.Length > 1
                                              End Function, 20))
            ' Client group, edge node, device and metric, then the three host columns, which the learnt tag has none of.
            Assert.Equal(New Object() {"DrvAG", "DrvAN", "", "Temp", "", "", ""}, CType(rows(1), Object()).Skip(4))
        Finally
            RemoveDriver("DrvA_SpBHost")
            broker.Dispose()
        End Try
    End Function
    <Fact>
    Public Sub KafkaAndAwsIoTReportAnErrorStatusWithoutAReachableBroker()
        ' Cloud ends are not to be had here: Kafka's bootstrap server is a closed loopback port, and the AWS IoT
        ' gateway, pointed at the same, has no device certificate and refuses to connect.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim closed = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim all = OASDrivers.m_DriverInterfacesRuntimeAll
        Try
            Assert.Equal("Success", AddDriver("DrvA_Kafka", {"Driver", "Kafka_BootstrapServers", "Enable"}, {"Kafka", "127.0.0.1:" & closed, True})(0))
            Assert.Equal("Success", AddDriver("DrvA_AWS", {"Driver", "IoTEndPoint", "AWSBrokerPort", "ClientID", "Enable"}, {"AWSIoTGateway", "127.0.0.1", closed, "DrvA_AWS_Client", True})(0))
            ' The status the configuration screens show for each driver (GetUIStatus), once the client has tried its broker.
            For Each name In {"DrvA_Kafka", "DrvA_AWS"}
                Assert.True(EngineFixture.WaitFor(Function() all.GetDriverRuntime(name)?.GetUIStatus() = "error", 20), name)
            Next
        Finally
            RemoveDriver("DrvA_Kafka")
            RemoveDriver("DrvA_AWS")
        End Try
    End Sub
    <Fact>
    Public Sub AzureIoTHubWhoseDeviceCannotRegisterStillRunsItsTicks()
        ' The IoT Hub registry is not to be had here, so the device registration fails. The driver
        ' goes on ticking and so reaches its licence check, which refuses it without a licence.
        Try
            Assert.Equal("Success", AddDriver("DrvA_Azure", {"Driver", "AzureIoTDeviceID", "AzureIoTConnectionString", "AzureIoTHubURL", "Enable"},
                                              {"AzureIoT", "DrvA_Device", "HostName=127.0.0.1;SharedAccessKeyName=iothubowner;SharedAccessKey=a2V5", "127.0.0.1", True})(0))
            Assert.False(OASLicense.Azure_License)
            Assert.True(EngineFixture.WaitFor(Function() OASLogs.HasActiveSystemError("AzureIoT", "DrvA_Azure"), 20))
        Finally
            RemoveDriver("DrvA_Azure")
        End Try
    End Sub

    ' Job 17: a client that sends the connection as the enum gets a serial Modbus driver, so a
    ' second Modbus driver on the same serial port is refused.
    <Fact>
    Public Sub SerialPortInUseIsRefusedWhenConnectionComesAsEnum()
        Dim names = {"Driver", "Connection", "ModbusType", "SerialPortNumber", "SerialPortName", "Enable"}
        Dim values As Object() = {"Modbus", ClassOASProperties.ConnectionTypes.Serial, "Master", 7, "/dev/ttyDrvAShared", False}
        Try
            Assert.Equal("Success", AddDriver("DrvA_Serial1", names, values)(0))
            Assert.Equal({"Error", "Serial Port Is already In use In Device Interface DrvA_Serial1"}, AddDriver("DrvA_Serial2", names, values))
        Finally
            RemoveDriver("DrvA_Serial1")
            RemoveDriver("DrvA_Serial2")
        End Try
    End Sub

    <Fact>
    Public Sub RuntimesFollowTheDriverConfigOnlyWhileRuntimeIsOn()
        Dim all = OASDrivers.m_DriverInterfacesRuntimeAll
        ' An operator stops runtime and adds a driver: it gets its runtime once runtime is started again, not before.
        Assert.Equal({"Success"}, OASRuntime.localStopRuntime())
        Try
            Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_FullyStopped AndAlso Not all.Runtime))
            Assert.Equal("Success", AddDriver("DrvA_Later", {"Driver", "Connection", "ModbusType", "IPAddress", "Enable"}, {"Modbus", "Ethernet", "Master", "127.0.0.1", False})(0))
            Thread.Sleep(300)
            Assert.Null(all.GetDriverRuntime("DrvA_Later"))
        Finally
            Assert.Equal({"Success"}, OASRuntime.localStartRuntime())
            Assert.True(Running())
        End Try
        Try
            Assert.True(EngineFixture.WaitFor(Function() all.GetDriverRuntime("DrvA_Later") IsNot Nothing))
            Assert.Equal("disabled", all.GetDriverRuntime("DrvA_Later").GetUIStatus())

            ' A tag whose driver has no runtime is not left waiting: it gets a bad value at once.
            Dim sink As New TagSink
            AddTag(New ClassDriverInterfaceTagAndDelegate(ClassParameter.ParameterSourceType.Modbus, "DrvA.Orphan.Value", "DrvA_NoSuchDriver", 1,
                   {ClassParameter.ParameterSourceType.Modbus, 1, ClassParameterModbusTag.ModbusMemoryTypes.HoldingRegister, 1, ClassParameterModbusTag.ModbusDataTypes.SignedInteger16Bit, 2, 125, 1, True, False, False}), sink)
            Dim v = NextValue(sink, Function(x) True, 10)
            Assert.NotNull(v)
            Assert.Null(v(2))
            Assert.False(CBool(v(1)))

            ' A removed driver's runtime is shut down and dropped.
            Assert.Equal("Success", OASDrivers.localRemoveDriverInterface("DrvA_Later")(0))
            Assert.True(EngineFixture.WaitFor(Function() all.GetDriverRuntime("DrvA_Later") Is Nothing))
        Finally
            RemoveDriver("DrvA_Later")
        End Try
    End Sub

    ' Job 17: a driver renamed by an update that sends only its new Name keeps its other settings.
    <Fact>
    Public Sub DriverRenamedByAnUpdateKeepsItsSettings()
        Try
            Assert.Equal("Success", AddDriver("DrvA_Old", {"Driver", "Connection", "ModbusType", "IPAddress", "Enable"}, {"Modbus", "Ethernet", "Master", "127.0.0.9", False})(0))
            Assert.Equal("Success", OASDrivers.localSetDriverInterfaceProperties(New Object() {False, New String() {"Name"}, New Object() {"DrvA_New"}}, 2, "DrvA_Old")(0))
            Assert.Equal("127.0.0.9", CType(DriverInterfaceManager.Instance.m_DriverInterfaces("DrvA_New"), ClassDriverInterface).IPAddress)
        Finally
            RemoveDriver("DrvA_Old")
            RemoveDriver("DrvA_New")
        End Try
    End Sub
End Class
