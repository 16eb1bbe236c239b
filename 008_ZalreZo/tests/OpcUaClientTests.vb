Imports System.Collections.Concurrent
Imports NormeTra.UaBase
Imports NormeTra.UaServer
Imports Xunit
Imports ZalreZo

''' <summary>
''' The engine's OPC UA clients (jobs 20, 21) against an OPC UA server built on part 010 in this
''' process (PlantServer): the SDK's loopback transport takes the engine's sessions to it by its URL.
''' </summary>
<Collection("Engine")>
Public Class OpcUaClientTests
    Implements IClassFixture(Of EngineFixture)

    Private Const PlantUri As String = "urn:test:plant"

    ''' <summary>Each test begins with runtime on and past its start delay, when the drivers and the alarms and events connections run.</summary>
    Public Sub New()
        Assert.True(EngineFixture.WaitFor(Function() OASDrivers.m_DriverInterfacesRuntimeAll.Runtime AndAlso Not OASRuntime.m_FullyStopped AndAlso OASRuntime.StartDelayCount > OASRuntime.StartDelayTarget, 60))
    End Sub

    ''' <summary>A server of part 010 with a node manager for its own namespace, as the engine's OPC UA server adds its own.</summary>
    Private Class PlantServer
        Inherits ServerManager
        Friend Plant As BaseNodeManager
        Friend Url As String

        Protected Overrides Sub OnRootNodeManagerStarted(nodeManager As RootNodeManager)
            Plant = New BaseNodeManager(Me)
            Plant.AddNamespaceUri(PlantUri)
        End Sub

        ''' <summary>Starts a server that registers its URL (any free port) with the loopback transport.</summary>
        Friend Shared Function Start() As PlantServer
            Dim url = "opc.tcp://localhost:" & EngineFixture.FreePort()
            Dim server As New PlantServer With {.Url = url}
            Dim application As New ApplicationInstanceBase
            application.SetApplicationSettings(New NormeTra.UaSchema.ConfigurationInMemory With {
                .ApplicationName = "Plant Server", .ApplicationUri = "urn:test:plantserver", .ProductName = "Plant", .ApplicationType = ApplicationType.Server,
                .BaseAddresses = New NormeTra.UaSchema.ListOfBaseAddresses From {url},
                .SecurityProfiles = New NormeTra.UaSchema.ListOfSecurityProfiles From {New NormeTra.UaSchema.SecurityProfile With {.ProfileUri = SecurityPolicyUris.None, .Enabled = True}},
                .ServerSettings = New NormeTra.UaSchema.ServerSettings With {.ProductName = "Plant", .UserIdentity = New NormeTra.UaSchema.UserIdentitySettings With {.EnableAnonymous = True}}})
            application.Start(server, Nothing, server, False)
            Return server
        End Function
    End Class

    ' Job 20: an OPC UA driver interface reads a server's variable into a tag (its namespace given by URI, looked up in the
    ' server's namespace array); the engine's browse lists the variable under the server's Objects folder.
    <Fact>
    Public Sub DriverReadsAServerVariableIntoATagAndBrowseListsIt()
        Dim server = PlantServer.Start()
        Dim driver = "OpcUa_Drv"
        Try
            Dim ns = server.NamespaceUris.GetIndex(PlantUri)
            server.Plant.CreateVariable(server.DefaultRequestContext, New CreateVariableSettings With {
                .ParentNodeId = ObjectIds.ObjectsFolder, .ReferenceTypeId = ReferenceTypeIds.Organizes, .RequestedNodeId = New NodeId("Tank.Level", CUShort(ns)),
                .BrowseName = New QualifiedName("Tank.Level", CUShort(ns)), .TypeDefinitionId = VariableTypeIds.BaseDataVariableType,
                .DataType = DataTypeIds.Double, .ValueRank = ValueRanks.Scalar, .Value = New [Variant](12.5)})
            ' The driver interface through the engine's config queue, the tag as OASDrivers.AddDriverInterfaceTags hands it on.
            Assert.Equal("Success", OASDrivers.localSetDriverInterfaceProperties(New Object() {True, New String() {"Name", "Driver", "OPCUAServer", "Enable"}, New Object() {driver, "OPCUA", server.Url, True}}, 2, driver)(0))
            Dim values As New BlockingCollection(Of Object())
            Dim tag As New ClassDriverInterfaceTagAndDelegate(ClassParameter.ParameterSourceType.OPCUA, "OpcUa.Level.Value", driver, 0.1,
                {ClassParameter.ParameterSourceType.OPCUA, "Tank.Level", PlantUri, ClassParameterOPCUATag.IdTypes.IdTypeString, 0.1, False, 1UI, True, -1.0,
                 ClassOASProperties.OPCUADataChangeTriggerTypes.StatusValue, ClassOASProperties.OPCUADeadbandTypes.None, 0.0})
            tag.DelegateForValueUpdate = Sub(raw, ts, quality, tsOnly) values.Add({If(raw Is Nothing, Nothing, raw(4)), quality})
            SyncLock DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable
                DriverInterfaceManager.Instance.DriverInterfaceTagsToAddToRuntimeAll_Hashtable(tag.FullTagPath) = tag
            End SyncLock
            DriverInterfaceManager.Instance.ADriverInterfaceTagChanged = True
            Dim item As Object() = Nothing
            Assert.True(EngineFixture.WaitFor(Function() values.TryTake(item, 500) AndAlso CBool(item(1)), 30))
            Assert.Equal(12.5, CDbl(item(0)))

            ' Browse from the Objects folder (no starting node): "Success", version, folders, their ids, variables, …
            Dim browsed = CType(OASOPCUA.localOPCUABrowse({1, server.Url, False, "", "", False}, Nothing, False), Object())
            Assert.Equal("Success", CStr(browsed(0)))
            Assert.Contains("Tank.Level", CType(browsed(4), String()))
        Finally
            OASDrivers.localRemoveDriverInterface(driver)
            server.Stop()
        End Try
    End Sub

    ' Job 20: the engine's browse of a node that the server does not have reports the server's
    ' refusal, not an empty success.
    <Fact>
    Public Sub BrowseOfAMissingNodeReportsAnError()
        Dim server = PlantServer.Start()
        Try
            Dim ns = server.NamespaceUris.GetIndex(PlantUri)
            Dim browsed = CType(OASOPCUA.localOPCUABrowse({1, server.Url, False, "", "ns=" & ns & ";s=Tank.Missing", False}, Nothing, False), Object())
            Assert.Equal("Error", CStr(browsed(0)))
        Finally
            server.Stop()
        End Try
    End Sub

    ' Job 20: two tags that ask for a device read of the same node in one batch both get the value read.
    <Fact>
    Public Sub DeviceReadOfOneNodeReachesEveryTagThatAskedForIt()
        Dim server = PlantServer.Start()
        Dim driver = "OpcUa_DevRead"
        Try
            Dim ns = server.NamespaceUris.GetIndex(PlantUri)
            server.Plant.CreateVariable(server.DefaultRequestContext, New CreateVariableSettings With {
                .ParentNodeId = ObjectIds.ObjectsFolder, .ReferenceTypeId = ReferenceTypeIds.Organizes, .RequestedNodeId = New NodeId("Tank.Volume", CUShort(ns)),
                .BrowseName = New QualifiedName("Tank.Volume", CUShort(ns)), .TypeDefinitionId = VariableTypeIds.BaseDataVariableType,
                .DataType = DataTypeIds.Double, .ValueRank = ValueRanks.Scalar, .Value = New [Variant](7.25)})
            Assert.Equal("Success", OASDrivers.localSetDriverInterfaceProperties(New Object() {True, New String() {"Name", "Driver", "OPCUAServer", "Enable"}, New Object() {driver, "OPCUA", server.Url, True}}, 2, driver)(0))
            Assert.True(EngineFixture.WaitFor(Function() OPCUAMaster.GetUIStatus(driver) = "connected", 30))
            ' The device reads as the driver runtime hands them on (TimerStep_DeviceRead), both in one batch.
            Dim sinks = {New BlockingCollection(Of Object()), New BlockingCollection(Of Object())}
            Dim items(1) As ClassDriverInterfaceTagAndDelegate
            For k = 0 To 1
                Dim sink = sinks(k)
                items(k) = New ClassDriverInterfaceTagAndDelegate(ClassParameter.ParameterSourceType.OPCUA, "OpcUa.Volume" & k & ".Value", driver, 0,
                    {ClassParameter.ParameterSourceType.OPCUA, "Tank.Volume", PlantUri, ClassParameterOPCUATag.IdTypes.IdTypeString})
                items(k).DelegateForValueUpdate = Sub(raw, ts, quality, tsOnly) sink.Add({If(raw Is Nothing, Nothing, raw(4)), quality})
            Next
            OPCUAMaster.UpdateDeviceReads(driver, items)
            For Each sink In sinks
                Dim item As Object() = Nothing
                Assert.True(sink.TryTake(item, 20000))
                Assert.True(CBool(item(1)))
                Assert.Equal(7.25, CDbl(item(0)))
            Next
        Finally
            OASDrivers.localRemoveDriverInterface(driver)
            server.Stop()
        End Try
    End Sub

    ' Job 21: an event the server reports on its Server object reaches the engine's alarm list through an alarms and
    ' events connection (OPC UA, events included).
    <Fact>
    Public Sub ServerEventAppearsInTheAlarmList()
        Dim server = PlantServer.Start()
        Dim name = "OpcUa_AE"
        Try
            ' The connection as the engine's CSV import adds it (the REST and TCP imports hand it on after their access check).
            Assert.Equal("Success", OASAEOPC.localCSVImportAEOPCServers({"Server Name,OPC UA Server URL,OPC UA Include Events", name & "," & server.Url & ",1"})(0))
            Dim alarmId = name & "_|_Tank1_|_Event"
            ' Reported until the connection has subscribed and the alarm is listed.
            Assert.True(EngineFixture.WaitFor(Function()
                                                  Dim e As New GenericEvent(server.FilterManager)
                                                  e.Initialize(Nothing, ObjectTypeIds.BaseEventType, ObjectIds.Server, "Tank1", EventSeverity.High, New LocalizedText("Level high"))
                                                  server.ReportEvent(e)
                                                  SyncLock OASAlarms.colAlarms
                                                      Return OASAlarms.colAlarms.ContainsKey(alarmId)
                                                  End SyncLock
                                              End Function, 60))
            SyncLock OASAlarms.colAlarms
                Assert.Contains("Level high", CType(OASAlarms.colAlarms(alarmId), ClassAlarm).Text)
            End SyncLock
        Finally
            SyncLock AEOPCServers
                CType(AEOPCServers(name.ToUpper), ClassAEOPCServer).Shutdown()
                AEOPCServers.Remove(name.ToUpper)
            End SyncLock
            server.Stop()
        End Try
    End Sub
End Class
