Imports System.Runtime.InteropServices

Partial Class OASNetwork

    ''' <summary>
    ''' The binary API's command dispatcher. A legacy request is {version, command, parameters}
    ''' (version 2 puts mode, host and GUID before the command, hence objectArrayOffset 3); the
    ''' parameters are an object array whose first item is their own version. Each command calls the
    ''' engine's handler of that name and answers with an object array (legacy) or the protobuf
    ''' reply bytes. A command without a handler here answers {"Error", message}.
    ''' CallDirectly is True for in-process calls (SecureLocalOPCSystems).
    ''' </summary>
    Private Shared Function localSecureWCFOPCSystems(objectArrayOffset As Integer, CommandName As String, objectArray() As Object, RemoteSCADAHosting As Integer, RemoteSCADAHostingNodeName As String, UseProtobuf As Boolean, ProtobufData As Byte(), OnlyAllowGetVersion As Boolean, UseAB As Boolean, A As String, B As String, InstanceID As String, CallDirectly As Boolean) As Object
        Try
            If UseProtobuf Then
                ' Protobuf requests carry a command number: the version query (300), and a classic
                ' object-array request in Classic_Wrapped (FENREVELCommands), which runs as a legacy
                ' request. ClassicWrap comes and goes sealed with ConfigPack under the caller's A,B
                ' value (B as the engine stores it; no user: the value of an empty A,B).
                If CommandName = CStr(FENREVELCommands.ClassicWrap) OrElse CommandName = CStr(FENREVELCommands.DirectClassic) Then
                    Dim sealed As Boolean = CommandName = CStr(FENREVELCommands.ClassicWrap)
                    Dim ab As String = If(String.IsNullOrEmpty(B), BrilaRel.ABFunctions.ComputeABAsString(A, B), B)
                    Dim wrapped As Byte() = If(sealed, BrilaRel.ABFunctions.ConfigUnPack(ab, InstanceID, ProtobufData), ProtobufData)
                    Dim classic = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Classic_Wrapped)(New IO.MemoryStream(wrapped))
                    Dim reply As Byte() = SecureWCFOPCSystems(classic.DataBytes, False, OnlyAllowGetVersion, UseAB, A, B, InstanceID)
                    Return If(sealed, BrilaRel.ABFunctions.ConfigPack(ab, InstanceID, reply), reply)
                End If
                If CommandName = "300" Then
                    Dim reply As New BrilaRel.Response_GetVersion_6 With {
                        .OASVersion = OASVersion.VersionNumber,
                        .AssemblyVersion = GetType(OASNetwork).Assembly.GetName().Version.ToString(),
                        .IsNetCore = True,
                        .LinuxOS = OASSystem.LinuxOS,
                        .ProcessorType = RuntimeInformation.ProcessArchitecture.ToString()}
                    Dim ms As New IO.MemoryStream
                    ProtoBuf.Serializer.Serialize(ms, reply)
                    Return ms.ToArray()
                End If
                Return Nothing
            End If

            If OnlyAllowGetVersion AndAlso CommandName <> "GetVersion" Then
                Return New String() {"Error", "Only GetVersion is allowed before the handshake."}
            End If

            Dim p() As Object = Nothing
            If objectArray IsNot Nothing AndAlso objectArray.Length > 2 + objectArrayOffset Then
                p = TryCast(objectArray(2 + objectArrayOffset), Object())
            End If
            Dim Arg = Function(i As Integer) As Object
                          If p Is Nothing OrElse i >= p.Length Then Return Nothing
                          Return p(i)
                      End Function
            Dim Success() As Object = {"Success"}

            Select Case CommandName
                Case "GetVersion"
                    Return New Object() {OASVersion.VersionNumber}
                Case "SecureWriteTagValues"
                    FENREVELWriteTagValues.SecureWriteTagValues(CStr(Arg(1)), CStr(Arg(2)), "", CType(Arg(3), String()), CType(Arg(4), Object()), CBool(If(Arg(5), False)))
                    Return Success
                Case "SecureGetOPCSystemsObject"
                    Return SecureGetOPCSystemsObject(CStr(Arg(1)), CStr(Arg(2)), CStr(Arg(3)), CInt(If(Arg(4), 1)))
                Case "SecureSetOPCSystemsObject"
                    Return SecureSetOPCSystemsObject(CStr(Arg(1)), CStr(Arg(2)), CStr(Arg(3)), Arg(4))
                Case "RemoveClientTagBroadcasts"
                    FENREVELClientTags.RemoveClientTagBroadcasts(CStr(Arg(1)), CBool(If(Arg(2), False)))
                    Return Success
                Case "RemoveAlarmLogBroadcasts"
                    OASAlarmLog.RemoveAlarmLogBroadcasts(CStr(Arg(1)), CBool(If(Arg(2), False)))
                    Return Success
                Case "RemoveTrendBroadcasts"
                    OASTrends.RemoveTrendBroadcasts(CStr(Arg(1)), CStr(Arg(2)), CBool(If(Arg(3), False)))
                    Return Success
                Case "SyncGetClientTagData"
                    Return FENREVELClientTags.SyncGetClientTagDataWithClientVersion(0, CStr(Arg(1)), CInt(If(Arg(2), 1)), False)
                Case "A"
                    Return FENREVELClientTags.SyncGetClientTagDataWithClientVersion(CInt(Arg(1)), "", CInt(If(Arg(2), 1)), False)
                Case "SecureGetTagNamesAndDataTypesByGroup"
                    Return OASTags.SecureGetTagNamesAndDataTypesByGroup(CStr(Arg(1)), CStr(Arg(2)), CStr(Arg(3)), CallDirectly)
                Case "SecureGetGroupNames"
                    Return FENREVELTagGroups.SecureGetGroupNames(CStr(Arg(1)), CStr(Arg(2)), CStr(Arg(3)), False, CallDirectly)
                Case "SecureAckAlarmsWithUser"
                    Return OASAlarms.SecureAckAlarmsWithUser(CStr(Arg(1)), CStr(Arg(2)), CType(Arg(3), String()), CStr(Arg(4)), CBool(If(Arg(5), False)), False)
                Case "GetHistoryTagNames_FromTagPath"
                    Return OASTrends.GetHistoryTagNames_FromTagPath(CStr(Arg(1)), CStr(Arg(2)), CallDirectly)
                Case "GetHistorySampleRate"
                    Return New Object() {OASTrends.GetHistorySampleRate(CType(Arg(1), String()), CDbl(Arg(2)))}
                Case "SyncGetChartData"
                    Return OASTrends.SyncGetChartData(CStr(Arg(1)), CDbl(If(Arg(2), 0)), CDbl(If(Arg(3), 0)), False, False)
                Case "SecureSyncRefreshChartData"
                    OASTrends.SecureSyncRefreshChartData(CStr(Arg(1)), CStr(Arg(2)), CStr(Arg(3)), CDbl(Arg(4)), CDbl(Arg(5)), CType(Arg(6), String()), CInt(If(Arg(7), 1)))
                    Return Success
                Case "SyncReadTags"
                    Return OASTags.SyncReadTags(CStr(Arg(1)), CStr(Arg(2)), CType(Arg(3), String()), CBool(If(Arg(4), False)), False)
                Case "SecureGetOptions"
                    Return OASOptions.SecureGetOptions(Arg(1), Arg(2), CInt(If(Arg(3), 1)), CBool(If(Arg(4), False)), False, 1, False, False, False)
                Case "SecureGetTagProperties"
                    Return OASTags.SecureGetTagProperties(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CBool(If(Arg(6), False)), CallDirectly, False)
                Case "SecureSetOptions"
                    Return OASOptions.SecureSetOptions(CStr(Arg(1)), CStr(Arg(2)), CType(Arg(3), String()), CType(Arg(4), Object()), CInt(Arg(0)), False)
                ' Configuration requests of the REST API's remote nodes: {version, user, password, ...}.
                Case "SecureSaveConfiguration"
                    Return OASTags.SecureSaveConfiguration(Arg(1), Arg(2), Arg(3), False, CallDirectly)
                Case "SecureSaveDBConfiguration"
                    Return OASDataLog.SecureSaveDBConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureSaveAlarmDBConfiguration"
                    Return OASAlarmLog.SecureSaveAlarmDBConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureSaveAlarmNotificationConfiguration"
                    Return OASAlarmNotification.SecureSaveAlarmNotificationConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureSaveRecipeConfiguration"
                    Return OASRecipes.SecureSaveRecipeConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureSaveDataRouteConfiguration"
                    Return OASDataRoute.SecureSaveDataRouteConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureSaveSecurityConfiguration"
                    Return OASSecurity.SecureSaveSecurityConfiguration(False, Arg(1), Arg(2), Arg(3))
                Case "SecureLoadConfiguration"
                    Return OASTags.SecureLoadConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureLoadDBConfiguration"
                    Return OASDataLog.SecureLoadDBConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureLoadAlarmDBConfiguration"
                    Return OASAlarmLog.SecureLoadAlarmDBConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureLoadAlarmNotificationConfiguration"
                    Return OASAlarmNotification.SecureLoadAlarmNotificationConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureLoadRecipeConfiguration"
                    Return OASRecipes.SecureLoadRecipeConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureLoadDataRouteConfiguration"
                    Return OASDataRoute.SecureLoadDataRouteConfiguration(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureLoadSecurityConfiguration"
                    Return OASSecurity.SecureLoadSecurityConfiguration(Arg(1), Arg(2), Arg(3))
                Case "SecureAddUser"
                    Return OASUsers.SecureAddUser(Arg(1), Arg(2), Arg(3))
                Case "SecureRemoveUser"
                    Return OASUsers.SecureRemoveUser(Arg(1), Arg(2), Arg(3))
                Case "SecureGetUsersProperties"
                    Return OASUsers.SecureGetUsersProperties(Arg(1), Arg(2), Arg(3), CBool(If(Arg(4), False)))
                Case "SecureAddSecurity"
                    Return OASSecurity.SecureAddSecurity(Arg(1), Arg(2), Arg(3))
                Case "SecureRemoveSecurity"
                    Return OASSecurity.SecureRemoveSecurity(Arg(1), Arg(2), Arg(3))
                Case "SecureGetSecurityProperties"
                    Return OASSecurity.SecureGetSecurityProperties(Arg(1), Arg(2), Arg(3), CBool(If(Arg(4), False)))
                Case "SecureAddDataRoute"
                    Return OASDataRoute.SecureAddDataRoute(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureRemoveDataRoute"
                    Return OASDataRoute.SecureRemoveDataRoute(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureGetRouteAnalysis"
                    Return OASDataRoute.SecureGetRouteAnalysis(Arg(1), Arg(2), Arg(3))
                Case "SecureAddAlarmNotification"
                    Return OASAlarmNotification.SecureAddAlarmNotification(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureRemoveAlarmNotification"
                    Return OASAlarmNotification.SecureRemoveAlarmNotification(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureGetCSVAlarmNotificationEndpointsStrings"
                    Return OASAlarmNotification.SecureGetCSVAlarmNotificationEndpointsStrings(Arg(1), Arg(2), CallDirectly)
                Case "SecureGetTagNames"
                    Return OASTags.SecureGetTagNames(Arg(1), Arg(2), Arg(3), CBool(If(Arg(4), False)), False, CallDirectly)
                Case "SecureAddTag"
                    Return OASTags.SecureAddTag(Arg(1), Arg(2), Arg(3), Arg(4), CallDirectly, False)
                Case "SecureRemoveTag"
                    Return OASTags.SecureRemoveTag(Arg(1), Arg(2), Arg(3), Arg(4), CallDirectly, False)
                Case "SecureAddGroup"
                    Return FENREVELTagGroups.SecureAddGroup(Arg(1), Arg(2), Arg(3), Arg(4), CallDirectly, False)
                Case "SecureRenameGroup"
                    Return FENREVELTagGroups.SecureRenameGroup(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CallDirectly)
                Case "SecureRemoveGroup"
                    Return FENREVELTagGroups.SecureRemoveGroup(Arg(1), Arg(2), Arg(3), Arg(4), CallDirectly)
                Case "SecureGetTrendPointGroupNames"
                    Return FENREVELTagGroups.SecureGetTrendPointGroupNames(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "GetParameterNames"
                    Return OASTags.GetParameterNames(Arg(1))
                Case "SecureGetLDCProperties"
                    Return OASLDC.SecureGetLDCProperties(Arg(1), Arg(2), Arg(3), CInt(Arg(0)), CallDirectly, CInt(If(Arg(4), 1)), CBool(If(Arg(5), False)))
                Case "SecureGetAlarmLogProperties"
                    Return OASAlarmLog.SecureGetAlarmLogProperties(Arg(1), Arg(2), Arg(3), CInt(Arg(0)), CallDirectly, CInt(If(Arg(4), 1)), CBool(If(Arg(5), False)))
                Case "SecureGetRecipeProperties"
                    Return OASRecipes.SecureGetRecipeProperties(Arg(1), Arg(2), Arg(3), CInt(Arg(0)), CallDirectly, CInt(If(Arg(4), 1)), CBool(If(Arg(5), False)))
                Case "SecureGetDriverInterfaceProperties"
                    Return OASDrivers.SecureGetDriverInterfaceProperties(Arg(1), Arg(2), Arg(3), CInt(Arg(0)), CallDirectly, CInt(If(Arg(4), 1)), CBool(If(Arg(5), False)), False)
                Case "SecureGetCSVDriverInterfaces"
                    Return OASDrivers.SecureGetCSVDriverInterfaces(Arg(1), Arg(2), CallDirectly)
                Case "SecureCSVImportDriverInterfaces"
                    Return OASDrivers.SecureCSVImportDriverInterfaces(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureGetDataLoggingData"
                    Return OASTrends.SecureGetDataLoggingData(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5))
                Case "TestSchemaRegistryConnection"
                    Return OASDrivers.TestSchemaRegistryConnection(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5))
                Case "SecureRemoveDB"
                    Return OASDataLog.SecureRemoveDB(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureTestDBConnection"
                    Return OASDataLog.SecureTestDBConnection(Arg(1), Arg(2), Arg(3))
                Case "SecureVerifyTable"
                    Return OASDataLog.SecureVerifyTable(Arg(1), Arg(2), Arg(3))
                Case "SecureAddAlarmDB"
                    Return OASAlarmLog.SecureAddAlarmDB(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureVerifyAlarmTable"
                    Return OASAlarmLog.SecureVerifyAlarmTable(Arg(1), Arg(2), Arg(3))
                Case "SecureGetAlarmRecentRows"
                    Return OASAlarmLog.SecureGetAlarmRecentRows(Arg(1), Arg(2), Arg(3), Arg(4))
                Case "SecureGetCSVAlarmDBStrings"
                    Return OASAlarmLog.SecureGetCSVAlarmDBStrings(Arg(1), Arg(2), CallDirectly)
                Case "SecureGetUDPBroadcastProperties"
                    Return OASUDPBroadcast.SecureGetUDPBroadcastProperties(Arg(1), Arg(2), CInt(If(Arg(3), 1)), CBool(If(Arg(4), False)), False)
                Case "SecureGetUDPReceiveProperties"
                    Return OASUDPReceive.SecureGetUDPReceiveProperties(Arg(1), Arg(2), CInt(If(Arg(3), 1)), CBool(If(Arg(4), False)), False)
                Case "SecureSetUDPBroadcastProperties"
                    Return OASUDPBroadcast.SecureSetUDPBroadcastProperties(Arg(1), Arg(2), Arg(3), Arg(4))
                Case "SecureSetUDPReceiveProperties"
                    Return OASUDPReceive.SecureSetUDPReceiveProperties(Arg(1), Arg(2), Arg(3), Arg(4))
                Case "SecureSetUser_Parameter_Values"
                    Return OASUsers.SecureSetUser_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(Arg(0)))
                Case "SecureSetSecurity_Parameter_Values"
                    Return OASSecurity.SecureSetSecurity_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(Arg(0)))
                Case "SecureSetDataRoute_Parameter_Values"
                    Return OASDataRoute.SecureSetDataRoute_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(Arg(0)), CBool(If(Arg(6), False)), CallDirectly, False)
                Case "SecureSetDB_Parameter_Values"
                    Return OASDataLog.SecureSetDB_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(Arg(0)), CBool(If(Arg(6), False)), CallDirectly, False)
                Case "SecureSetAlarmNotification_Parameter_Values"
                    Return OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(Arg(0)), CallDirectly, False)
                Case "SecureSetRecipe_Parameter_Values"
                    Return OASRecipes.SecureSetRecipe_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(Arg(0)), CallDirectly, False)
                Case "SecureSetTag_Parameter_Values"
                    Return OASTags.SecureSetTag_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), Arg(6), Arg(7), CInt(If(Arg(8), Arg(0))), CallDirectly, If(ModuleCommon.TimeStampIsUTC, DateTime.UtcNow, DateTime.Now), False)
                Case "SecureSetTagProperties"
                    Return OASTags.SecureSetTagProperties(Arg(1), Arg(2), Arg(3), CBool(If(Arg(4), False)), False, "")
                Case "SecureGetTag_Parameter_Value"
                    Return OASTags.SecureGetTag_Parameter_Value(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), Arg(6), CallDirectly)
                Case "SecureGetTag_Parameter_Values"
                    Return OASTags.SecureGetTag_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(If(Arg(6), Arg(0))), CallDirectly)
                Case "SecureGetTag_Parameters_Values"
                    Return OASTags.SecureGetTag_Parameters_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(If(Arg(6), Arg(0))), CallDirectly)
                Case "SecureGetCSVTagStringsByGroup"
                    Return OASTags.SecureGetCSVTagStringsByGroup(Arg(1), Arg(2), Arg(3), Arg(4), CallDirectly, CBool(If(Arg(5), False)))
                Case "SecureCSVImport"
                    Return OASTags.SecureCSVImport(Arg(1), Arg(2), Arg(3))
                Case "SecureCSVImportAlarmDBs"
                    Return OASAlarmLog.SecureCSVImportAlarmDBs(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureCSVImportAlarmNotifications"
                    Return OASAlarmNotification.SecureCSVImportAlarmNotifications(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureCSVImportAlarmNotificationEndpoints"
                    Return OASAlarmNotification.SecureCSVImportAlarmNotificationEndpoints(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureGetCSVAlarmNotificationStrings"
                    Return OASAlarmNotification.SecureGetCSVAlarmNotificationStrings(Arg(1), Arg(2), CallDirectly)
                Case "SecureGetDataRouteProperties"
                    Return OASDataRoute.SecureGetDataRouteProperties(Arg(1), Arg(2), Arg(3), CInt(Arg(0)), CallDirectly, CInt(If(Arg(4), 1)), CBool(If(Arg(5), False)))
                Case "SecureGetAlarmNotificationProperties"
                    Return OASAlarmNotification.SecureGetAlarmNotificationProperties(Arg(1), Arg(2), Arg(3), CInt(Arg(0)), CallDirectly, CInt(If(Arg(4), 1)), CBool(If(Arg(5), False)))
                Case "SecureGetDataLogProperties"
                    Return OASDataLog.SecureGetDataLogProperties(Arg(1), Arg(2), Arg(3), CInt(Arg(0)), CallDirectly, CInt(If(Arg(4), 1)), CBool(If(Arg(5), False)))
                Case "SecureAddDB"
                    Return OASDataLog.SecureAddDB(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureRemoveAlarmDB"
                    Return OASAlarmLog.SecureRemoveAlarmDB(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureAddRecipe"
                    Return OASRecipes.SecureAddRecipe(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SecureRemoveRecipe"
                    Return OASRecipes.SecureRemoveRecipe(Arg(1), Arg(2), Arg(3), CallDirectly)
                Case "SecureVerifyRecipeTable"
                    Return OASRecipes.SecureVerifyRecipeTable(Arg(1), Arg(2), Arg(3))
                Case "SecureSyncHistoryChartDataReturnAllData"
                    OASTrends.SecureSyncHistoryChartDataReturnAllData(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), Arg(6), Arg(7), Arg(8), Arg(9), Arg(10), Arg(11), CallDirectly, CBool(If(Arg(12), False)))
                    Return Success
                Case "SecureSyncHistoryChartDataWithStrings"
                    OASTrends.SecureSyncHistoryChartDataWithStrings(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), Arg(6), Arg(7), Arg(8), Arg(9), Arg(10), Arg(11), CBool(If(Arg(12), False)), CallDirectly)
                    Return Success
                Case "RemoveAlarmBroadcasts"
                    OASAlarms.RemoveAlarmBroadcasts(Arg(1), Arg(2))
                    Return Success
                Case "SecureLatchResets"
                    OASAlarms.SecureLatchResets(Arg(1))
                    Return Success
                Case "SyncGetAlarmData"
                    Return OASAlarms.SyncGetAlarmData(Arg(1), False)
                Case "SecureSyncRefreshAlarmLogDataWithUser"
                    OASAlarmLog.SecureSyncRefreshAlarmLogDataWithUser(Arg(1), Arg(2), Arg(3), Arg(4), CInt(Arg(0)), False, CBool(If(Arg(5), False)))
                    Return Success
                Case "SyncGetAlarmLogData"
                    Return OASAlarmLog.SyncGetAlarmLogData(Arg(1), Arg(2), False)
                Case "CSVDriverInterfaceHeaderString"
                    Return New Object() {OASDrivers.CSVDriverInterfaceHeaderString()}
                Case "CSVAlarmDBHeaderString"
                    Return New Object() {OASAlarmLog.CSVAlarmDBHeaderString()}
                Case "CSVAlarmNotificationHeaderString"
                    Return New Object() {OASAlarmNotification.CSVAlarmNotificationHeaderString()}
                Case "CSVAlarmNotificationEndpointsHeaderString"
                    Return New Object() {OASAlarmNotification.CSVAlarmNotificationEndpointsHeaderString()}
                Case "UpdateWebAlarmData"
                    ' The request carries the network node before the request type.
                    Return OASWebComm.UpdateWebAlarmData(CStr(Arg(1)), CStr(Arg(2)), CStr(Arg(4)), CStr(Arg(3)), CStr(Arg(5)), CStr(Arg(6)), False)
                Case Else
                    Return New String() {"Error", "Unknown command " & CommandName}
            End Select
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("localSecureWCFOPCSystems: " & CommandName & ": Exception: " & ex.Message)
            Return New String() {"Error", CommandName & ": " & ex.Message}
        End Try
    End Function

End Class
