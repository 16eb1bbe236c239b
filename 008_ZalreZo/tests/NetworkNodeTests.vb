Imports Xunit
Imports ZalreZo

''' <summary>
''' Engine-to-engine requests over the binary TCP API, on the engine started in this process
''' (EngineFixture), which asks itself through 127.0.0.1 on its own TCP port: a client tag of a
''' network node, and a live data cloud (remote SCADA hosting) node that relays requests to it.
''' </summary>
<Collection("Engine")>
Public Class NetworkNodeTests
    Implements IClassFixture(Of EngineFixture)

    Private Shared Function Read(tag As String) As Object
        Dim r = OASTags.localGetTag_Parameter_Value("Value", "Value", tag, "", True)
        Assert.Equal("Success", CStr(r(0)))
        Return r(1)
    End Function

    ''' <summary>Stops runtime and starts it again, as a user does to take new tags in.</summary>
    Private Shared Sub Restart()
        OASRuntime.localStopRuntime()
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_FullyStopped))
        Assert.Equal({"Success"}, OASRuntime.localStartRuntime())
        Assert.True(EngineFixture.WaitFor(Function() Not OASRuntime.m_FullyStopped AndAlso OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60))
    End Sub

    <Fact>
    Public Sub ClientTagOfANetworkNodeReadsItsRamp()
        ' The node serves tag reads only once security is set up (an admin exists).
        OASSecurity.Securities.SetAdminUser("nodeadmin", "NodeAdmin1")
        Assert.True(EngineFixture.WaitFor(Function() OASRuntime.m_InRuntime AndAlso Not OASRuntime.m_FullyStopped, 60))
        Assert.Equal("Success", CStr(OASTags.localProcessCSVImport("", "", {"Tag,Value - Source,Value - Tag Client Item", "NodeSrc,Simulation,", "NodeRamp,Tag,\\127.0.0.1\NodeSrc.Value"}, Nothing, False, False, True, "")(0)))
        Restart()
        Try
            ' The simulated ramp moves: the client tag follows it through the node.
            Dim first As Double = 0
            Assert.True(EngineFixture.WaitFor(Function()
                                                  first = CDbl(If(Read("NodeRamp"), 0))
                                                  Return first <> 0
                                              End Function, 60))
            Assert.True(EngineFixture.WaitFor(Function() CDbl(If(Read("NodeRamp"), 0)) <> first, 20))
        Finally
            ' Both removed as they were imported (master override): no client of the node, and no
            ' moving tag that clients once watched, stays behind.
            Assert.Equal("Success", OASTags.SecureRemoveTags("", "", {"NodeRamp", "NodeSrc"}, {"", ""}, True, True)(0))
            Restart()
        End Try
    End Sub

    <Fact>
    Public Sub LiveDataCloudNodeRelaysRequestsToItsEngine()
        OASSecurity.Securities.SetAdminUser("nodeadmin", "NodeAdmin1")
        Dim pw = OASSecurity.Securities.GetEncryptedPasswordForUser("nodeadmin")
        ' This engine hosts itself as node "NodeRelay": it fetches the requests relayed to that name.
        Assert.Equal("Success", OASLDC.localAddRemoteSCADAHostServer("nodeadmin", pw, {1, True, "127.0.0.1", "NodeRelay"})(0))
        Try
            Assert.True(EngineFixture.WaitFor(Function() OASLDC.RemoteSCADAHostingNodesConnected.ContainsKey("NodeRelay"), 30))
            Dim browse As New ClassNetworkNodeBrowse("", "127.0.0.1", "NodeRelay")
            Assert.Equal(OASVersion.VersionNumber, browse.VersionNumber)
            Assert.Contains("Ramp", browse.GetTagNames("", "nodeadmin", New ClassSecEncrypt(ClassSecurities.PasswordEncryptionKey).EncryptData("NodeAdmin1")))
        Finally
            OASLDC.localDeleteRemoteSCADAHostServer("nodeadmin", pw, "Server: 127.0.0.1 Hosting Name: NodeRelay")
        End Try
    End Sub

    ''' <summary>A history reply (kind 3) has 12 header slots before its tag names.</summary>
    <Fact>
    Public Sub TrendNodeInfoFindsThePenOfAHistoryReply()
        Dim info As New ClassTrendNetworkNodeInfo("localhost", "")
        Dim reply As Object() = {1, 0, 3, 0, 1, 0, Nothing, Nothing, 0, 0, "Chart", 4, "Ramp.Value"}
        info.AllDataUpdate(reply, {New Pen("Other.Value"), New Pen("Ramp.Value")})
        Assert.Equal({2}, info.PenIndexes)
    End Sub

    ''' <summary>A trend node marked removed polls no more: a later history block request is never taken up.</summary>
    <Fact>
    Public Sub RemovedTrendNodeStopsItsTimer()
        Dim node As New ClassTrendNetworkNode("localhost", "", "NodeTrendStop", "", "")
        node.StopRuntime()
        Assert.True(EngineFixture.WaitFor(Function() node.Removed, 10))
        node.RequestGetAllHistoryBlock()
        Try
            Assert.False(EngineFixture.WaitFor(Function() node.GetAllHistoryBlocked, 1))
        Finally
            node.ReleaseGetAllHistoryBlock()
        End Try
    End Sub
End Class
