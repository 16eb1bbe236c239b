' Runs the requests that SecureWCFOPCSystems hands over once they are to be answered on this
' engine rather than relayed. Protobuf requests first resolve a wrapped classic request or the
' version query, then go by live data cloud mode and command number to localProtobufCommand.
' Legacy requests go by command name to the handler of the same name and answer with an object
' array. Cred, SealKey, Proto and Bytes are shared by the numbered cases.
' SetRemoteSCADAHostingData fills the response table and event map that a relaying
' SecureWCFOPCSystems call waits on, keyed by that call's GUID.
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
        ' A single Try covers both paths, so any exception from a handler, a cast or a protobuf
        ' decode ends in the Catch below.
        Try
            ' Protobuf requests are answered inside this block and never reach the legacy name
            ' dispatch. The OnlyAllowGetVersion check below applies to legacy requests, and a
            ' wrapped classic request passes it on to its inner call.
            If UseProtobuf Then
                ' Protobuf requests carry a command number: the version query (300), and a classic
                ' object-array request in Classic_Wrapped (FENREVELCommands), which runs as a legacy
                ' request. ClassicWrap comes and goes sealed with ConfigPack under the caller's A,B
                ' value (B as the engine stores it; no user: the value of an empty A,B).
                If CommandName = CStr(FENREVELCommands.ClassicWrap) OrElse CommandName = CStr(FENREVELCommands.DirectClassic) Then
                    ' Both wrap commands share one decode path, and only ClassicWrap unseals the
                    ' request and seals the reply.
                    Dim sealed As Boolean = CommandName = CStr(FENREVELCommands.ClassicWrap)
                    ' The key comes from the caller's own A and B. Per-request credentials are not
                    ' looked at here.
                    Dim ab As String = SealKey(A, B)
                    ' The seal uses the same key and InstanceID in both directions, so a reply
                    ' only opens for whoever sealed the request.
                    Dim wrapped As Byte() = If(sealed, BrilaRel.ABFunctions.ConfigUnPack(ab, InstanceID, ProtobufData), ProtobufData)
                    ' The wrapper's DataBytes hold a complete legacy packet, including its version
                    ' and, from version 2, its live data cloud fields.
                    Dim classic = ProtoBuf.Serializer.Deserialize(Of BrilaRel.Classic_Wrapped)(New IO.MemoryStream(wrapped))
                    ' The inner bytes go back through SecureWCFOPCSystems with UseProtobuf False,
                    ' so a wrapped request can still be relayed to another node or handled locally
                    ' by name, just like an unwrapped legacy one.
                    Dim reply As Byte() = SecureWCFOPCSystems(classic.DataBytes, False, OnlyAllowGetVersion, UseAB, A, B, InstanceID)
                    ' The reply is sealed only when the request was sealed, so each caller gets
                    ' back the form it sent.
                    Return If(sealed, BrilaRel.ABFunctions.ConfigPack(ab, InstanceID, reply), reply)
                End If
                If CommandName = CStr(FENREVELCommands.GetVersion) Then
                    ' AssemblyVersion is read from the assembly that holds OASNetwork at run time,
                    ' and IsNetCore is set to True in this code.
                    Dim reply As New BrilaRel.Response_GetVersion_6 With {
                        .OASVersion = OASVersion.VersionNumber,
                        .AssemblyVersion = GetType(OASNetwork).Assembly.GetName().Version.ToString(),
                        .IsNetCore = True,
                        .LinuxOS = OASSystem.LinuxOS,
                        .ProcessorType = RuntimeInformation.ProcessArchitecture.ToString()}
                    ' The reply is already a byte array, so it is returned as is and not passed on
                    ' to localProtobufCommand.
                    Dim ms As New IO.MemoryStream
                    ProtoBuf.Serializer.Serialize(ms, reply)
                    Return ms.ToArray()
                End If
                ' CommandName came from the packet's CommandNumber.ToString, so CInt gets back the
                ' same number, such as 317. A non-numeric name would throw and end in the Catch.
                Return localProtobufCommand(CInt(CommandName), ProtobufData, RemoteSCADAHosting, RemoteSCADAHostingNodeName, A, B, InstanceID)
            End If

            ' Only the exact name "GetVersion" gets through. Everything else gets a two-item error
            ' array, which the caller repacks into bytes like any other reply.
            If OnlyAllowGetVersion AndAlso CommandName <> "GetVersion" Then
                Return New String() {"Error", "Only GetVersion is allowed before the handshake."}
            End If

            ' When p stays Nothing, every Arg call below returns Nothing, so handlers receive
            ' their defaults or Nothing.
            Dim p() As Object = Nothing
            ' The parameter block sits after version and command. For {1, "SecureAddTag", params}
            ' that is index 2. For a version 2 packet {2, mode, host, guid, "SecureAddTag",
            ' params} the offset is 3, giving index 5. TryCast leaves p as Nothing when the item
            ' is not an Object array.
            If objectArray IsNot Nothing AndAlso objectArray.Length > 2 + objectArrayOffset Then
                p = TryCast(objectArray(2 + objectArrayOffset), Object())
            End If
            ' A secure request with no user and the value the engine stores for one (as REST's
            ' remote calls send it) runs as that user, as the handlers in
            ' OASNetwork.SecureSetAndGetOPCSystemsObject.vb take it.
            If CommandName.StartsWith("Secure") AndAlso p IsNot Nothing AndAlso p.Length > 2 AndAlso TypeOf p(1) Is String AndAlso CStr(p(1)) = "" AndAlso TypeOf p(2) Is String AndAlso CStr(p(2)) <> "" Then
                ' p is the array held in objectArray, so replacing items 1 and 2 changes the
                ' request in place. Every handler below then sees the pair that GetAB returns
                ' instead of the blank user.
                Dim ab As ABHashed = OASSecurity.Securities.GetAB(CStr(p(2)))
                p(1) = ab.A
                p(2) = ab.B
            End If
            ' Returns Nothing for any index past the end of p, so short parameter blocks from
            ' older senders fall back to the If defaults. For p = {1, "u", "pw"}, Arg(5) is
            ' Nothing and CBool(If(Arg(5), False)) is False.
            Dim Arg = Function(i As Integer) As Object
                          If p Is Nothing OrElse i >= p.Length Then Return Nothing
                          Return p(i)
                      End Function
            ' One array is returned by every case whose handler has no result of its own.
            Dim Success() As Object = {"Success"}

            Select Case CommandName
                Case "GetVersion"
                    Return New Object() {OASVersion.VersionNumber}
                Case "SecureWriteTagValues"
                    ' The third argument is always an empty string here, and a missing sixth item
                    ' defaults to False.
                    FENREVELWriteTagValues.SecureWriteTagValues(CStr(Arg(1)), CStr(Arg(2)), "", CType(Arg(3), String()), CType(Arg(4), Object()), CBool(If(Arg(5), False)))
                    Return Success
                Case "SecureGetOPCSystemsObject"
                    ' A missing version item (Arg(4)) defaults to 1.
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
                    ' Reads by the GUID in Arg(1) with a numeric ID of 0. The "A" case below does
                    ' the reverse.
                    Return FENREVELClientTags.SyncGetClientTagDataWithClientVersion(0, CStr(Arg(1)), CInt(If(Arg(2), 1)), False)
                Case "A"
                    ' Arg(1) is converted to an integer ID and the GUID is empty, so the same
                    ' handler looks the client up by number instead.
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
                    ' The single result is wrapped in a one-item array, because the legacy reply
                    ' must be an object array.
                    Return New Object() {OASTrends.GetHistorySampleRate(CType(Arg(1), String()), CDbl(Arg(2)))}
                Case "SyncGetChartData"
                    ' Missing sample rate or time frame items become 0.
                    Return OASTrends.SyncGetChartData(CStr(Arg(1)), CDbl(If(Arg(2), 0)), CDbl(If(Arg(3), 0)), False, False)
                Case "SecureSyncRefreshChartData"
                    ' Handlers with no result are called only for their effect and answer Success.
                    OASTrends.SecureSyncRefreshChartData(CStr(Arg(1)), CStr(Arg(2)), CStr(Arg(3)), CDbl(Arg(4)), CDbl(Arg(5)), CType(Arg(6), String()), CInt(If(Arg(7), 1)))
                    Return Success
                Case "SyncReadTags"
                    Return OASTags.SyncReadTags(CStr(Arg(1)), CStr(Arg(2)), CType(Arg(3), String()), CBool(If(Arg(4), False)), False)
                Case "SecureGetOptions"
                    Return OASOptions.SecureGetOptions(Arg(1), Arg(2), CInt(If(Arg(3), 1)), CBool(If(Arg(4), False)), False, 1, False, False, False)
                Case "SecureGetTagProperties"
                    Return OASTags.SecureGetTagProperties(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CBool(If(Arg(6), False)), CallDirectly, False)
                Case "SecureSetOptions"
                    ' The parameter block's own version, item 0, is passed as the last setting to
                    ' the handler.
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
                    ' The version comes from Arg(8), or the block's own version when Arg(8) is
                    ' missing. The timestamp is UTC or local time, depending on
                    ' ModuleCommon.TimeStampIsUTC.
                    Return OASTags.SecureSetTag_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), Arg(6), Arg(7), CInt(If(Arg(8), Arg(0))), CallDirectly, If(ModuleCommon.TimeStampIsUTC, DateTime.UtcNow, DateTime.Now), False)
                Case "SecureSetTagProperties"
                    Return OASTags.SecureSetTagProperties(Arg(1), Arg(2), Arg(3), CBool(If(Arg(4), False)), False, "")
                Case "SecureGetTag_Parameter_Value"
                    Return OASTags.SecureGetTag_Parameter_Value(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), Arg(6), CallDirectly)
                Case "SecureGetTag_Parameter_Values"
                    ' As above, Arg(6) falls back to the block's version in Arg(0).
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
                Case "GetVersionAndClientPacketRate"
                    ' The client ID is looked up only when the parameter block is version 2 or
                    ' later. A block of {1} yields {VersionNumber, ClientPacketRate, 0}.
                    Return New Object() {OASVersion.VersionNumber, ClientPacketRate, If(CInt(Arg(0)) >= 2, FENREVELClientTags.GetClientIDNumber(CStr(Arg(1))), 0)}
                Case "InRuntime"
                    Return New Object() {OASRuntime.m_InRuntime}
                Case "SecureGetTagsAndProperties"
                    Return OASTags.SecureGetTagsAndProperties(Arg(1), Arg(2), Arg(3), CBool(If(Arg(4), False)), CInt(If(Arg(5), 1)), False, CallDirectly, False, False)
                Case "SecureSyncRefreshAlarmDataWithUserAndFilter"
                    OASAlarms.SecureSyncRefreshAlarmDataWithUserAndFilter(Arg(1), Arg(2), Arg(3), Arg(4), CInt(Arg(5)), CInt(Arg(6)), Arg(7), CBool(Arg(8)), CBool(Arg(9)), CBool(Arg(10)), CBool(Arg(11)), CInt(If(Arg(12), 1)), False, CBool(If(Arg(13), False)), False)
                    Return Success
                Case "GetWebTrendData"
                    ' Arg(10) is passed before the two dates in Arg(8) and Arg(9), matching the
                    ' order the handler takes them. Missing dates become Date.MinValue.
                    Return OASWebComm.GetWebTrendData(Arg(1), Arg(2), Arg(3), Arg(4), CDbl(If(Arg(5), 0)), CDbl(If(Arg(6), 0)), Arg(7), Arg(10), CDate(If(Arg(8), Date.MinValue)), CDate(If(Arg(9), Date.MinValue)), CBool(If(Arg(11), False)), Arg(12), False, False, True)
                Case "GetWebAlarmData"
                    ' Unlike the trend case, most arguments here have no default, so a short block
                    ' makes CInt or CDate throw, and the Catch turns that into an error reply.
                    Return OASWebComm.GetWebAlarmData(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), Arg(6), CInt(Arg(7)), CInt(Arg(8)), Arg(9), CBool(Arg(10)), CBool(Arg(11)), CBool(Arg(12)), CBool(Arg(13)), CDate(Arg(14)), CDate(Arg(15)), CBool(If(Arg(16), False)), CBool(If(Arg(17), False)))
                Case "GetWebTagsAndProperties"
                    Return OASWebComm.GetWebTagsAndProperties(Arg(1), Arg(2), "localhost", "", Arg(3), CBool(If(Arg(4), False)), CInt(If(Arg(5), 1)), False, False)
                Case "GetRemoteSCADAHostingData"
                    ' The node name comes from the packet's LDC host field, not from the parameter
                    ' block.
                    Dim sends = OASLDC.GetRemoteSCADAHostingData(RemoteSCADAHostingNodeName, CStr(Arg(1)))
                    If sends Is Nothing Then Return Nothing
                    ' Each pending send becomes two items, GUID then bytes. Two sends give {1, 0,
                    ' {g1, b1, g2, b2}}.
                    Return New Object() {1, 0, sends.SelectMany(Function(x) New Object() {x.GUIDFromClientNode, x.SendBytes}).ToArray()}
                Case "SetRemoteSCADAHostingData"
                    ' A missing pairs item is Nothing, and the If in the loop bound turns it into
                    ' an empty array so the loop does not run.
                    Dim pairs() As Object = CType(Arg(1), Object())
                    ' The bound of Length minus 2 in steps of 2 reads whole pairs only. With 5
                    ' items, i takes 0 and 2, and item 4 is never read.
                    For i As Integer = 0 To If(pairs, {}).Length - 2 Step 2
                        SetRemoteSCADAHostingData(CStr(pairs(i)), CType(pairs(i + 1), Byte()))
                    Next
                    Return Success
                ' REST operations sent to a network node: each to the handler its controller calls
                ' when no node is given.
                Case "SecureSetAlarmDB_Parameter_Values"
                    Return OASAlarmLog.SecureSetAlarmDB_Parameter_Values(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), 2, CallDirectly, False)
                Case "SecureGetServiceErrors"
                    Return OASLogs.GetServiceErrors(Arg(1), Arg(2), Arg(3), Arg(4), Arg(5), CInt(If(Arg(6), 1)), False)
                Case "SecureConfigValues"
                    Return OASConfig.SecureConfigValues(Arg(1), Arg(2), Arg(3), Arg(4), CInt(If(Arg(5), 1)), False, False)
                Case "ABBrowse"
#If TARGET_OS_WINDOWS = 1 Then
                    ' Chosen at compile time: the Windows build calls the browse handler.
                    Return OASAB.SecureABBrowse(Arg(1), Arg(2), Arg(3), CallDirectly, False)
#Else
                    ' Other builds answer with an error array instead of calling the handler.
                    Return New Object() {"Error", "AB browsing is available on Windows only."}
#End If
                Case "SystemExportBundle"
                    ' A missing fourth item becomes False and a missing fifth becomes an empty
                    ' string.
                    Return CalraRen.SystemTransferControllerCore.HandleRemoteExport(Arg(1), Arg(2), CBool(If(Arg(3), False)), CStr(If(Arg(4), "")))
                Case "SecureSaveReportConfiguration"
                    Return OASReports.SecureSaveReportConfiguration(Arg(1), Arg(2), Arg(3), "")
                Case "SecureLoadReportConfiguration"
                    Return OASReports.SecureLoadReportConfiguration(Arg(1), Arg(2), Arg(3), False, "")
                Case "SecureGetTrendPointTagNames"
                    Return OASTags.SecureGetTrendPointTagNames(Arg(1), Arg(2), Arg(3), False, True, CallDirectly, False)
                Case "SecureGetAEOPCServersProperties"
                    Return OASAEOPC.SecureGetAEOPCServersProperties(Arg(1), Arg(2), Arg(3), CInt(If(Arg(4), 1)), CallDirectly, 1, CBool(If(Arg(5), False)))
                Case "SNMPBrowse"
                    Return OASSNMP.SecureSNMPBrowse(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SNMPDiscover"
                    Return SNMPDiscovery.SecureSNMPDiscover(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SNMPMibs"
                    Return SNMPMibImport.SecureSNMPMibs(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "SNMPTagPlan"
                    Return SNMPDiscovery.SecureSNMPTagPlan(Arg(1), Arg(2), Arg(3), CallDirectly, False)
                Case "CSVHeaderString"
                    ' {1}, or {3, True} for the group columns.
                    Return OASTags.CSVHeaderString(CInt(Arg(0)) >= 3 AndAlso CBool(Arg(1)))
                Case "ReturnValuesForOASDriver"
                    ' A custom driver program's exchange: {1, name, its key/value array}.
                    Return OASDrivers.ReturnValuesForOASDriver(p, Nothing, False)
                Case "RESTSecureSaveConfiguration"
                    ' The file path is the engine's own m_TagConfigurationFilePath, and any path
                    ' the request might carry is not used.
                    Return OASTags.SecureSaveConfiguration(Arg(1), Arg(2), OASTags.m_TagConfigurationFilePath, False, CallDirectly)
                Case Else
                    ' Unknown names answer an error array rather than Nothing, so a legacy caller
                    ' always gets a reply it can decode.
                    Return New String() {"Error", "Unknown command " & CommandName}
            End Select
        Catch ex As Exception
            ' Conversion failures such as CInt on a string, and exceptions thrown by handlers,
            ' both end here.
            If OASLogs.m_LogErrors Then OASLogs.LogError("localSecureWCFOPCSystems: " & CommandName & ": Exception: " & ex.Message)
            ' The reply names the command and the exception message, using the same two-item error
            ' form as an unknown command.
            Return New String() {"Error", CommandName & ": " & ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' The numbered protobuf requests that engines send to each other: each decodes its request
    ''' message of part 003, calls the engine's handler and answers with the message the sender
    ''' reads. A live data cloud node's own fetch (LDCMode 4) and replies (LDCMode 5) come here too.
    ''' A command without a handler here answers Nothing.
    ''' </summary>
    Private Shared Function localProtobufCommand(Command As Integer, Data As Byte(), RemoteSCADAHosting As Integer, RemoteSCADAHostingNodeName As String, A As String, B As String, InstanceID As String) As Byte()
        ' The live data cloud mode is checked before the command number. A packet in either
        ' hosting mode is answered here, whatever its command.
        Select Case RemoteSCADAHosting
            Case BrilaRel.OASPacket._LDCMode.GetHostingData
                ' The request message only supplies the instance GUID. The node name comes from
                ' the packet's LDC host.
                Dim sends = OASLDC.GetRemoteSCADAHostingData(RemoteSCADAHostingNodeName, Proto(Of BrilaRel.Request_GetRemoteSCADAHostingData)(Data).InstanceGUID)
                If sends Is Nothing Then Return Nothing
                ' Each pending send keeps its GUID, bytes and ForceOld flag. Nothing from the
                ' store is answered with Nothing, not with an empty message.
                Return Bytes(New BrilaRel.Response_GetRemoteSCADAHostingData With {.Version = 1, .GUIDBytesForceOld = sends.Select(Function(x) New BrilaRel.GUID_And_Bytes_Force_Old With {.GUID = x.GUIDFromClientNode, .DataAsBytes = x.SendBytes, .ForceOld = x.ForceOld}).ToArray()})
            Case BrilaRel.OASPacket._LDCMode.SetHostingData
                ' A message with no replies can carry Nothing for GUIDAndBytes, and the If makes
                ' that an empty loop.
                For Each reply In If(Proto(Of BrilaRel.Request_SetRemoteSCADAHostingData)(Data).GUIDAndBytes, {})
                    ' Each reply is stored and the call waiting on its GUID is woken.
                    SetRemoteSCADAHostingData(reply.GUID, reply.DataAsBytes)
                Next
                ' The empty array acknowledges the replies without giving a result.
                Return {}
        End Select

        ' Set by Cred in each case that runs under a user. The other cases leave it unset.
        Dim c As ABHashed
        Select Case Command
            ' Client tags of a network node (ClassClientNetworkNode).
            Case 317
                Dim req = Proto(Of BrilaRel.Get_Version_And_Client_Packet_Rate)(Data)
                ' An empty ClientIDGUID answers client ID 0 without a lookup.
                Return Bytes(New BrilaRel.Response_GetVersionAndClientPacketRate With {.OASVersion = OASVersion.VersionNumber, .ClientPacketRate = ClientPacketRate, .ClientID = If(req.ClientIDGUID = "", 0, FENREVELClientTags.GetClientIDNumber(req.ClientIDGUID))})
            Case 316
                Dim req = Proto(Of BrilaRel.Refresh_Client_Tag_Data)(Data)
                ' With the request's user fields blank, the connection's A and B are used. See
                ' Cred below.
                c = Cred(req.UEP, A, B)
                ' A repeated protobuf field with no items can arrive as Nothing, so the tag list
                ' defaults to empty.
                FENREVELClientTags.SecureSyncRefreshSpecificClientTagDataWithWatchDogRate(c.A, c.B, req.InstanceGUID, If(req.Tags, {}), req.WatchDogRate, req.RefreshAll, req.ClientVersion, True)
            Case 365
                Dim req = Proto(Of BrilaRel.Version_GUID_Version)(Data)
                ' The handler's result is returned as is, without going through Bytes.
                Return FENREVELClientTags.SyncGetClientTagDataWithClientVersion(0, req.InstanceGUID, req.ClientVersion, True)
            Case 366
                Dim req = Proto(Of BrilaRel.Version_Int_Version)(Data)
                Return FENREVELClientTags.SyncGetClientTagDataWithClientVersion(req.IntVal, "", req.ClientVersion, True)
            Case 41
                Dim req = Proto(Of BrilaRel.Version_GUID_Bool)(Data)
                FENREVELClientTags.RemoveClientTagBroadcasts(req.GUID, req.BoolVal)
            Case 361
                Dim req = Proto(Of BrilaRel.Write_Tag_Values)(Data)
                c = Cred(req.UEP, A, B)
                ' Each value object is unwrapped with GetValue into a plain value before the
                ' write.
                FENREVELWriteTagValues.SecureWriteTagValues(c.A, c.B, "", If(req.TagNames, {}), If(req.OASValues, {}).Select(Function(v) v.GetValue()).ToArray(), False)
            Case 310
                ' The value is written as a protobuf message by Bytes.
                Return Bytes(RuntimeStarted)
            Case 375
                Return Bytes(OASRuntime.m_InRuntime)
            ' Browse of a network node (ClassNetworkNodeBrowse).
            Case 27
                Dim req = Proto(Of BrilaRel.Ver_User_Pass)(Data)
                c = Cred(req.UEP, A, B)
                Dim nodes = SecureGetOPCSystemsObject(c.A, c.B, "RemoteSCADAHostingNodesConnected", 1)
                ' The first item of the handler's result is the result string. A second item, when
                ' present, is read as the node list, and TryCast gives Nothing for anything other
                ' than a String array.
                Return Bytes(New BrilaRel.Connected_Nodes With {.Result = CStr(nodes(0)), .Nodes = If(nodes.Length > 1, TryCast(nodes(1), String()), Nothing)})
            Case 76
                ' Version 3 (multi-node update) asks for the groups with their tag qualities.
                Dim req = Proto(Of BrilaRel.Get_Group_Names)(Data)
                c = Cred(req.UEP, A, B)
                ' Version 3 and later requests get the groups together with their qualities. Older
                ' requests get the plain group names.
                If req.Version >= 3 Then Return Bytes(FENREVELTagGroups.SecureGetGroupNamesAndQualities(c.A, c.B, req.ReferenceGroup, False, "", True, req.GetAllGroupNames))
                Return Bytes(FENREVELTagGroups.SecureGetGroupNames(c.A, c.B, req.ReferenceGroup, False, False))
            Case 48
                Dim req = Proto(Of BrilaRel.Get_Tag_Names)(Data)
                c = Cred(req.UEP, A, B)
                Return Bytes(OASTags.SecureGetTagNames(c.A, c.B, req.ReferenceGroup, req.GetAllTagNames, False, False))
            Case 49
                ' Sealed with ConfigPack as a classic wrap is, unless it came through a live data cloud node.
                Dim req = Proto(Of BrilaRel.Get_Tags_And_Properties)(Data)
                c = Cred(req.UEP, A, B)
                Dim reply = Bytes(OASTags.SecureGetTagsAndProperties(c.A, c.B, req.ReferenceGroup, req.GetAllTagNames, 1, False, False, True, False))
                ' The seal key comes from the resolved credentials in c, not from the connection's
                ' A and B. When RemoteSCADAHosting is not 0, the reply goes back unsealed.
                Return If(RemoteSCADAHosting = 0, BrilaRel.ABFunctions.ConfigPack(SealKey(c.A, c.B), InstanceID, reply), reply)
            Case 68
                ' Sealed under the user's stored value: with the connection's instance, or through a
                ' live data cloud node with the stored value itself.
                Dim req = Proto(Of BrilaRel.Ver_User_Pass_String)(Data)
                c = Cred(req.UEP, A, B)
                ' One key is computed and then used both as the seal key and, through a live data
                ' cloud node, in place of the instance.
                Dim key = SealKey(c.A, c.B)
                Return BrilaRel.ABFunctions.ConfigPack(key, If(RemoteSCADAHosting = 0, InstanceID, key), Bytes(OASTags.SecureGetTagNamesAndDataTypesByGroup(c.A, c.B, req.StringValue, False)))
            ' Trends of a network node (ClassTrendNetworkNode, OASWebComm).
            Case 171
                Dim req = Proto(Of BrilaRel.Ver_User_Pass_String_String)(Data)
                Return Bytes(OASTrends.GetHistoryTagNames_FromTagPath(req.StringValue1, req.StringValue2, False))
            Case 295
                Dim req = Proto(Of BrilaRel.Get_History_Sample_Rate)(Data)
                Return Bytes(OASTrends.GetHistorySampleRate(req.HistoryTags, req.HistoryTimeFrame))
            Case 292
                Dim req = Proto(Of BrilaRel.Refresh_Chart_Data)(Data)
                c = Cred(req.UEP, A, B)
                OASTrends.SecureSyncRefreshChartData(c.A, c.B, req.InstanceGUID, req.UpdateRate, req.TimeFrame, req.TrendTags, req.VersionForData)
            Case 293, 294
                Dim req = Proto(Of BrilaRel.Sync_History_Chart_Data_ReturnAllData)(Data)
                c = Cred(req.UEP, A, B)
                ' Cases 293 and 294 decode the same message and differ only in the handler. The
                ' two handlers take the local-time flag and the False argument in opposite
                ' positions.
                If Command = 293 Then
                    OASTrends.SecureSyncHistoryChartDataWithStrings(c.A, c.B, req.InstanceGUID, req.HistoryTags, req.FullTagPaths, req.StatProcessing, req.StartDateAsString, req.EndDateAsString, req.TimeFrame, req.SampleRate, req.HistoryMatchingIndex, req.XAxis_DateAndTimeAsLocal, False)
                Else
                    OASTrends.SecureSyncHistoryChartDataReturnAllData(c.A, c.B, req.InstanceGUID, req.HistoryTags, req.FullTagPaths, req.StatProcessing, req.StartDateAsString, req.EndDateAsString, req.TimeFrame, req.SampleRate, req.HistoryMatchingIndex, False, req.XAxis_DateAndTimeAsLocal)
                End If
            Case 296
                Dim req = Proto(Of BrilaRel.History_Chart_Data_With_Custom_Fields)(Data)
                c = Cred(req.UEP, A, B)
                ' The handler reads its parameters from an object array, so the fields are packed
                ' in the order it expects, with the version first.
                OASTrends.HistoryChartDataWithCustomFields(c.A, c.B, New Object() {req.Version, req.InstanceGUID, req.HistoryTags, req.FullTagPaths, req.StatProcessing, req.HistoryCustomQuery, req.MinSampleRate, req.HistoryMatchingIndex, req.ReturnFullHistory, req.XAxis_DateAndTimeAsLocal}, False)
            Case 37
                Dim req = Proto(Of BrilaRel.Remove_Trend_Broadcasts)(Data)
                OASTrends.RemoveTrendBroadcasts(req.NetworkNodeGUIDToRemove, req.ChartInstanceGUIDToRemove, req.RefreshConnections)
            Case 368
                Dim req = Proto(Of BrilaRel.Get_Chart_Data)(Data)
                Return Bytes(OASTrends.SyncGetChartData(req.ChartInstanceGUID, req.SampleRate, req.TimeFrame, req.FromGetWebTrendData, True))
            Case 31
                Dim req = Proto(Of BrilaRel.Get_Web_Trend_Data)(Data)
                c = Cred(req.UEP, A, B)
                Return Bytes(OASWebComm.GetWebTrendData(c.A, c.B, req.RequestType, req.ChartInstanceGUID, req.SampleRate, req.TimeFrame, req.TagNames, req.HistoryTagNames, req.HistoryStartDate, req.HistoryEndDate, req.ReturnAllDataWithTimes, req.HistoryStatProcessing, True, False, True))
            Case 33
                Dim req = Proto(Of BrilaRel.Get_Web_Tags_And_Properties)(Data)
                c = Cred(req.UEP, A, B)
                Return Bytes(OASWebComm.GetWebTagsAndProperties(c.A, c.B, "localhost", "", req.ReferenceGroup, req.GetAllTagNames, req.VersionForCall, True, False))
            ' Alarms and alarm logs of a network node (ClassAlarmNotificationNetworkNode,
            ' ClassAlarmDBNetworkNode, OASAlarms, OASWebComm).
            Case 299
                Dim req = Proto(Of BrilaRel.Refresh_Alarm_Log_With_User_And_Filter)(Data)
                c = Cred(req.UEP, A, B)
                OASAlarms.SecureSyncRefreshAlarmDataWithUserAndFilter(c.A, c.B, req.InstanceGUID, req.Groups, req.MinPriority, req.MaxPriority, req.AlarmTypes, req.IncludeActive, req.IncludeActiveAcked, req.IncludeNotActive, req.IncludeNotActiveAcked, req.VersionForAlarmData, True, False, False)
            Case 367
                Return Bytes(OASAlarms.SyncGetAlarmData(Proto(Of BrilaRel.Version_String)(Data).TheString, True))
            Case 38
                Dim req = Proto(Of BrilaRel.Remove_Alarm_Broadcasts)(Data)
                OASAlarms.RemoveAlarmBroadcasts(req.NetworkNodeInstanceGUID, req.AlarmInstanceGUID)
            Case 332
                Dim req = Proto(Of BrilaRel.Refresh_Alarm_Log_With_User)(Data)
                c = Cred(req.UEP, A, B)
                OASAlarmLog.SecureSyncRefreshAlarmLogDataWithUser(c.A, c.B, req.InstanceGUID, req.LoggingGroup, req.Version, True, False)
            Case 369
                Dim req = Proto(Of BrilaRel.Get_Alarm_Log_Data)(Data)
                Return Bytes(OASAlarmLog.SyncGetAlarmLogData(req.InstanceGUID, req.LoggingGroup, True))
            Case 40
                Dim req = Proto(Of BrilaRel.Remove_Alarm_Log_Broadcasts)(Data)
                OASAlarmLog.RemoveAlarmLogBroadcasts(req.InstanceGUID, req.CallRefresh)
            Case 342
                Dim req = Proto(Of BrilaRel.Ver_User_Pass_String_Strings_Bool)(Data)
                c = Cred(req.UEP, A, B)
                Return Bytes(OASAlarms.SecureAckAlarmsWithUser(c.A, c.B, req.StringValues, req.StringValue, req.BoolValue, False))
            Case 343
                ' The message is decoded as an array, and each element's string set is boxed into
                ' one object array item for the handler.
                OASAlarms.SecureLatchResets(If(Proto(Of BrilaRel.Strings_Array())(Data), {}).Select(Function(x) CObj(x.theStrings)).ToArray())
            Case 36
                Dim req = Proto(Of BrilaRel.Update_Web_Alarm_Data)(Data)
                c = Cred(req.UEP, A, B)
                OASWebComm.UpdateWebAlarmData(c.A, c.B, req.RequestType, req.NetworkNode, req.AlarmID, req.Comment, False)
            ' Multi-node update (OASMultiNodeUpdate).
            Case 26
                c = Cred(Proto(Of BrilaRel.Ver_User_Pass_String)(Data).UEP, A, B)
                ' StringValue is always "Success". Whether the user exists is carried only in
                ' BoolValue, which is True when the check's first item is "Success".
                Return Bytes(New BrilaRel.String_Bool With {.StringValue = "Success", .BoolValue = CStr(OASSecurity.Securities.CheckIfUserExists(c.A, c.B)(0)) = "Success"})
            Case 18
                Dim req = Proto(Of BrilaRel.Update_Version)(Data)
                c = Cred(req.UEP, A, B)
                Dim r = JalbeRaVersion.SecureUpdateOASVersion(c.A, c.B, {req.Version, req.OASBytes, req.UpdateBytes, req.EngineZipSubDirectory, req.UpdateZipSubDirectory})
                ' The error string is the second result item when there is one, and otherwise
                ' empty.
                Return Bytes(New BrilaRel.Result_And_ErrorString With {.Success = CStr(r(0)) = "Success", .ErrorString = If(r.Length > 1, CStr(r(1)), "")})
            Case Else
                ' Unknown command numbers answer Nothing, not an empty array.
                Return Nothing
        End Select
        ' Cases that only run a handler fall through to here and answer an empty byte array. The
        ' caller can tell this apart from Nothing, which marks an unknown command.
        Return {}
    End Function

    ''' <summary>The key of a sealed (ConfigPack) request and reply: B as the engine stores it; no user: the value of an empty A,B.</summary>
    Private Shared Function SealKey(A As String, B As String) As String
        ' A non-empty B is used as the key as it is. Only an empty or Nothing B makes the key be
        ' computed from A and B.
        Return If(String.IsNullOrEmpty(B), BrilaRel.ABFunctions.ComputeABAsString(A, B), B)
    End Function

    ''' <summary>
    ''' The user and password a request runs under: from version 311 a sender leaves the request's
    ''' own blank and the connection's A,B stand for them; through a live data cloud node the user
    ''' is blank and the password is the value the engine stores (GetAB).
    ''' </summary>
    Private Shared Function Cred(UEP As BrilaRel.U_EP, A As String, B As String) As ABHashed
        ' A request with no credentials, or with both fields empty, runs under the connection's
        ' pair.
        If UEP Is Nothing OrElse (UEP.UserName = "" AndAlso UEP.EncryptedPassword = "") Then Return New ABHashed(A, B)
        ' An empty user name with a non-empty password field means the field holds the engine's
        ' stored value. For a field of "x", the pair GetAB("x") returns is used.
        If UEP.UserName = "" Then Return OASSecurity.Securities.GetAB(UEP.EncryptedPassword)
        ' Otherwise the request's own user and password are used as sent.
        Return New ABHashed(UEP.UserName, UEP.EncryptedPassword)
    End Function

    ''' <summary>
    ''' Decodes a protobuf message of type T from a request's data.
    ''' </summary>
    Private Shared Function Proto(Of T)(Data As Byte()) As T
        ' Data of Nothing becomes an empty array, because the MemoryStream constructor throws on
        ' Nothing.
        Return ProtoBuf.Serializer.Deserialize(Of T)(New IO.MemoryStream(If(Data, {})))
    End Function

    ''' <summary>A handler's reply as Object is written as the message it holds.</summary>
    Private Shared Function Bytes(Of T)(Value As T) As Byte()
        ' Writes a handler's result as a protobuf message.
        Dim ms As New IO.MemoryStream
        ' When T is only Object, the generic serializer has no message type to go by. NonGeneric
        ' uses the runtime type of Value instead.
        If GetType(T) Is GetType(Object) Then
            ProtoBuf.Serializer.NonGeneric.Serialize(ms, Value)
        Else
            ' For a known T, such as a response class, the typed serializer is used directly.
            ProtoBuf.Serializer.Serialize(Of T)(ms, Value)
        End If
        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' A live data cloud node's reply to a request relayed to it (SecureWCFOPCSystems): stored under
    ''' the request's GUID, and the waiting call woken.
    ''' </summary>
    Private Shared Sub SetRemoteSCADAHostingData(GUID As String, Data As Byte())
        ' The response is stored before the event is signalled, so a call woken by the Set below
        ' finds its data in the table. An earlier reply under the same GUID is overwritten.
        SyncLock OASLDC.RemoteSCADAHostingResponseHashtable
            OASLDC.RemoteSCADAHostingResponseHashtable(GUID) = Data
        End SyncLock
        ' The two locks are taken one after the other and never held together. Any other code that
        ' takes both locks in the opposite order cannot deadlock with this method.
        SyncLock m_RemoteSCADAMREs
            ' If no event is registered under the GUID, for example because the waiting call
            ' already timed out and removed it, the data is only stored.
            If m_RemoteSCADAMREs.ContainsKey(GUID) Then m_RemoteSCADAMREs(GUID).Set()
        End SyncLock
    End Sub

End Class
