Imports System.Reflection
Imports Newtonsoft.Json
Imports Xunit
Imports ZalreZo

''' <summary>
''' Tags made, changed and deleted while runtime runs (EngineFixture: licence scanned, runtime on),
''' through the engine calls of the REST tag endpoints and the CSV import: the running engine hands
''' them to their drivers and the UDP receive at once, with no runtime restart.
''' </summary>
<Collection("Engine")>
Public Class RuntimeTagChangeTests
    Implements IClassFixture(Of EngineFixture)

    Public Sub New()
        Assert.True(EngineFixture.WaitFor(Function() OASDrivers.m_DriverInterfacesRuntimeAll.Runtime AndAlso Not OASRuntime.m_FullyStopped AndAlso OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60))
    End Sub

    ''' <summary>An admin of the engine's security and the credential the engine stores for it.</summary>
    Private Shared Function Admin() As String
        OASSecurity.Securities.SetAdminUser("rtcadmin", "RtcAdmin1")
        Return OASSecurity.Securities.GetEncryptedPasswordForUser("rtcadmin")
    End Function

    ''' <summary>POST/PUT tag: the REST bodies as TagsControllerCore hands them to the engine.</summary>
    Private Shared Function RestSetTags(pw As String, ParamArray json As String()) As String()
        Dim tags = json.Select(Function(j) JsonConvert.DeserializeObject(Of CalraRen.Messages.Tags)(j)).ToList()
        Return OASTags.SecureSetTagProperties("rtcadmin", pw, CalraRen.TagsControllerCore.GetTagValues(tags), True, False, "")
    End Function

    ''' <summary>The tags ClassDriverInterfacesAll holds for a driver (its DriverInterfacesListContainingAllTags).</summary>
    Private Shared Function DriverTags(driver As String) As String()
        Try
            Dim all = CType(GetType(ClassDriverInterfacesAll).GetField("DriverInterfacesListContainingAllTags", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(OASDrivers.m_DriverInterfacesRuntimeAll), Dictionary(Of String, Object))
            Return If(all.ContainsKey(driver), CType(all(driver), Dictionary(Of String, Object)).Keys.ToArray(), Array.Empty(Of String)())
        Catch ex As InvalidOperationException
            Return Array.Empty(Of String)()
        End Try
    End Function

    ' Two tags made over REST from a Modbus driver reach it at once (without a Modbus
    ' licence it reports "Modbus Not Licensed"); a tag deleted over REST leaves its driver's list.
    <Fact>
    Public Sub RestTagsReachTheirDriverWhileRuntimeRuns()
        Dim pw = Admin()
        Const Driver = "RtcModbus"
        Assert.Equal("Success", OASDrivers.localSetDriverInterfaceProperties(New Object() {True, New String() {"Name", "Driver", "Connection", "ModbusType", "IPAddress", "TCPPortNumber", "Enable"},
                                                                              New Object() {Driver, "Modbus", "Ethernet", "Master", "127.0.0.1", EngineFixture.FreePort(), True}}, 2, Driver)(0))
        Try
            Assert.Equal("Success", RestSetTags(pw, "{""TagName"":""Rtc.M1"",""Value_ParameterSource"":""Modbus"",""Value_DriverInterface"":""RtcModbus"",""Value_ModbusAddress"":1}",
                                                    "{""TagName"":""Rtc.M2"",""Value_ParameterSource"":""Modbus"",""Value_DriverInterface"":""RtcModbus"",""Value_ModbusAddress"":2}")(0))
            Assert.True(EngineFixture.WaitFor(Function() DriverTags(Driver).Contains("Rtc.M1.Value") AndAlso DriverTags(Driver).Contains("Rtc.M2.Value"), 10))
            Assert.True(EngineFixture.WaitFor(Function() OASLogs.HasActiveSystemError("Modbus", Driver), 20))
            Assert.Equal("Success", OASTags.SecureRemoveTag("rtcadmin", pw, "M1", "Rtc", False, False)(0))
            Assert.True(EngineFixture.WaitFor(Function() Not DriverTags(Driver).Contains("Rtc.M1.Value"), 10))
            Assert.Contains("Rtc.M2.Value", DriverTags(Driver))
        Finally
            OASTags.SecureRemoveTag("rtcadmin", pw, "M2", "Rtc", False, False)
            OASDrivers.localRemoveDriverInterface(Driver)
        End Try
    End Sub

    ' A source whose last listener is an alarm-text calculation keeps its entry when another
    ' listener of it is removed.
    <Fact>
    Public Sub TagClientValueWithAnAlarmTextCalcIsKeptOnRemove()
        Dim calc As ModuleCommon.DelegateCalcClientTagUpdateValues = Sub(s, v, t, q, a, p)
                                                                      End Sub
        Dim plain As ModuleCommon.DelegateClientTagUpdateValues = Sub(v, t, q)
                                                                  End Sub
        Dim entry As New ClassTagClientValue("RtcSrc.Value", "RtcDst.HighAlarmLimit", calc, True)
        entry.AddTagParameter("RtcOther.Value", plain)
        Assert.False(entry.RemoveTagParameter("RtcOther.Value"))
        Assert.False(entry.RemoveDBEvent("RtcLog"))
    End Sub

    ' The UDP broadcast's tag list, once set with a name given twice, takes a new name set with it.
    <Fact>
    Public Sub UdpBroadcastTagListTakesANewTagAfterARepeatedOne()
        Dim pw = Admin()
        Try
            Assert.Equal("Success", OASUDPBroadcast.SecureSetUDPBroadcastProperties("rtcadmin", pw, {"UDPTagsToSend"}, {New String() {"RtcUdpA.Value", "RtcUdpA.Value"}})(0))
            Assert.Equal("Success", OASUDPBroadcast.SecureSetUDPBroadcastProperties("rtcadmin", pw, {"UDPTagsToSend"}, {New String() {"RtcUdpA.Value", "RtcUdpB.Value"}})(0))
            Assert.Contains("RtcUdpB.Value", OASUDPBroadcast.UDPTagsToSend)
        Finally
            OASUDPBroadcast.SecureSetUDPBroadcastProperties("rtcadmin", pw, {"UDPTagsToSend"}, {New String() {}})
        End Try
    End Sub

    ' A UDP broadcast packet is its 32-byte header and the data length the header states.
    <Fact>
    Public Sub UdpBroadcastPacketIsHeaderAndData()
        Dim message As New ClassUDPTransmitMessage()
        message.SendNewMessage(New Byte() {1, 2, 3}, 0.5)
        Dim packet = message.GetMessageToTransmit(Date.UtcNow)
        Assert.Equal(3, BitConverter.ToInt32(packet, 20))
        Assert.Equal(32 + 3, packet.Length)
    End Sub

    ' The engine's UDP broadcast sets a UDP-sourced tag added while runtime runs,
    ' in the clear and with the secure-UDP passphrase.
    <Fact>
    Public Sub UdpBroadcastSetsATagAddedWhileRuntimeRuns()
        Dim pw = Admin()
        Dim port = EngineFixture.FreePort()
        Assert.Equal("Success", OASTags.SecureCSVImport("rtcadmin", pw, {"Tag,Value - Source,Value - Value,Value - UDP Client Item", "RtcUdpSrc,Value,7,", "RtcUdpDst,UDPClientTag,0,RtcUdpSrc.Value"})(0))
        Assert.Equal("Success", OASUDPReceive.SecureSetUDPReceiveProperties("rtcadmin", pw, {"PortNumbers", "EnableUDPReceive"}, {New Integer() {port}, True})(0))
        Assert.Equal("Success", OASUDPBroadcast.SecureSetUDPBroadcastProperties("rtcadmin", pw, {"UDPSendAllTags", "UDPTagsToSend", "ClientIPsAndPorts", "UDPBroadcastRate", "EnableUDPBroadcast"},
                                                                                {False, New String() {"RtcUdpSrc.Value"}, New Object() {New String() {"127.0.0.1"}, New Integer() {port}}, 0.2, True})(0))
        Dim dst = Function() OASTags.localGetTag_Parameter_Value("Value", "Value", "RtcUdpDst", "", True)(1)
        Try
            Assert.True(EngineFixture.WaitFor(Function() Equals(CStr(dst()), "7"), 20), CStr(dst()))
            Environment.SetEnvironmentVariable("OAS_SECURE_UDP_PASSPHRASE", "rtc secure udp")
            UDPCrypto.Reload()
            Assert.True(UDPCrypto.IsEnabled())
            FENREVELWriteTagValues.WriteTagValues({"RtcUdpSrc.Value"}, {8}, True)
            Assert.True(EngineFixture.WaitFor(Function() Equals(CStr(dst()), "8"), 20), CStr(dst()))
        Finally
            Environment.SetEnvironmentVariable("OAS_SECURE_UDP_PASSPHRASE", Nothing)
            UDPCrypto.Reload()
            OASUDPBroadcast.SecureSetUDPBroadcastProperties("rtcadmin", pw, {"EnableUDPBroadcast", "ClientIPsAndPorts"}, {False, New Object() {New String() {}, New Integer() {}}})
            OASUDPReceive.SecureSetUDPReceiveProperties("rtcadmin", pw, {"EnableUDPReceive", "PortNumbers"}, {False, New Integer() {}})
        End Try
    End Sub

    ' A tag config request that fails, here one whose Value array is too short, leaves the
    ' request queued after it in the same batch to run and answer.
    <Fact>
    Public Sub TagConfigRequestAfterAFailingOneIsAnswered()
        Dim good = Guid.NewGuid().ToString()
        SyncLock OASTags.m_TagConfigQueue
            OASTags.m_TagConfigQueue.Enqueue(New ClassNameAndObject("localResetTrendXSamples", Array.Empty(Of Object)(), Guid.NewGuid().ToString()))
            OASTags.m_TagConfigQueue.Enqueue(New ClassNameAndObject("localResetTrendXSamples", New Object() {Array.Empty(Of String)()}, good))
        End SyncLock
        Assert.True(EngineFixture.WaitFor(Function() OASTags.m_TagConfigResponses.ContainsKey(good), 30))
        OASTags.m_TagConfigResponses.Remove(good)
    End Sub
End Class
