' Saves or loads a named configuration set for a web REST session, either on this server or on a
' remote node/LDC reached through RESTServiceModule.GetLDCData. Both functions resolve the file
' name, choose a branch by a case-insensitive configuration type (several types accept aliases),
' add the type's extension when it is missing, and then call either the local secure save/load
' routine or the remote method of the same name. For most types the local path first records an
' audit entry through OASConfig.EmitConfigSave or EmitConfigLoad. The returned string array is
' read as a status followed by a message and mapped to an OK response, an ERROR response or an
' Unauthorized result.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Partial Public Class ConfigControllerCore

    ''' <summary>
    ''' Saves the current configuration to a file. When config is Nothing, only the tag
    ''' configuration is saved, to OASTags.m_TagConfigurationFilePath locally or through the remote
    ''' "RESTSecureSaveConfiguration" method. Otherwise config.ConfigType selects the subsystem.
    ''' </summary>
    Public Shared Function SaveConfiguration(session As WebRESTSession, config As Messages.Config, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' Holds the raw string array from whichever save routine runs. If no branch assigns it, it
        ' stays Nothing and the RESTNetworkException check below is raised.
        Dim ResultSet() As String = Nothing
        ' Filled only after the Select. In the Case Else branch it is still Nothing, so the
        ' default "Configuration type unknown" text is the message that gets thrown.
        Dim result() As Object = Nothing

        If config Is Nothing Then
            ' The save runs locally only when both networknode and ldc are blank. If either is
            ' given, the request goes remote; for example, networknode "" with ldc "Site1" takes
            ' the GetLDCData path. Using And instead of AndAlso is harmless here because
            ' IsNullOrWhiteSpace accepts Nothing.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' The audit entry is written before the save itself, using the same path that is
                ' passed to the save.
                OASConfig.EmitConfigSave(session.Username, "Tags", OASTags.m_TagConfigurationFilePath)
                ResultSet = OASTags.SecureSaveConfiguration(session.Username, session.CryptPassword, OASTags.m_TagConfigurationFilePath, False, False)
            Else
                ' The remote arguments are 1, "" and the encrypted password, with no file name.
                ' The typed branches below add fn as a fourth element.
                ResultSet = RESTServiceModule.GetLDCData("RESTSecureSaveConfiguration", New Object() {1, "", session.CryptPassword}, networknode, ldc)
            End If
        Else

            ' Every typed branch starts from this resolved path and may then add its own extension
            ' to it.
            Dim fn As String = ResolveConfigFilePath(config.Filename)

            ' The type is lower-cased, so "Tags", "TAGS" and "tag" all match the same branch. A
            ' Nothing ConfigType throws before any branch is reached.
            Select Case config.ConfigType.ToLower

                Case "tags", "tag"
                    ' The extension test ignores case and only checks the end of the name. "plant"
                    ' becomes "plant.Tags" and "plant.TAGS" is left as is, but "plant.tags.bak"
                    ' becomes "plant.tags.bak.Tags".
                    If Not fn.ToLower.EndsWith(".tags") Then fn = fn & ".Tags"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        OASConfig.EmitConfigSave(session.Username, "Tags", fn)
                        ResultSet = OASTags.SecureSaveConfiguration(session.Username, session.CryptPassword, fn, False, False)
                    Else
                        ' Remote calls name the target method as a string and pass the arguments
                        ' as an object array: 1, "", the encrypted password and fn.
                        ResultSet = RESTServiceModule.GetLDCData("SecureSaveConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                    End If

                Case "datalog", "datalogging"
                    If Not fn.ToLower.EndsWith(".datalog") Then fn = fn & ".DataLog"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        OASConfig.EmitConfigSave(session.Username, "Data Logging", fn)
                        ResultSet = OASDataLog.SecureSaveDBConfiguration(session.Username, session.CryptPassword, fn, False)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSaveDBConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                    End If

                Case "alarmlog", "alarmlogging"
                    If Not fn.ToLower.EndsWith(".alarmlog") Then fn = fn & ".AlarmLog"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        OASConfig.EmitConfigSave(session.Username, "Alarm Logging", fn)
                        ResultSet = OASAlarmLog.SecureSaveAlarmDBConfiguration(session.Username, session.CryptPassword, fn, False)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSaveAlarmDBConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                    End If

                Case "alarmnotification"
                    If Not fn.ToLower.EndsWith(".alarmnotification") Then fn = fn & ".AlarmNotification"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        OASConfig.EmitConfigSave(session.Username, "Alarm Notification", fn)
                        ResultSet = OASAlarmNotification.SecureSaveAlarmNotificationConfiguration(session.Username, session.CryptPassword, fn, False)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSaveAlarmNotificationConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                    End If

                Case "recipe", "recipes"
                    If Not fn.ToLower.EndsWith(".recipes") Then fn = fn & ".Recipes"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        OASConfig.EmitConfigSave(session.Username, "Recipes", fn)
                        ResultSet = OASRecipes.SecureSaveRecipeConfiguration(session.Username, session.CryptPassword, fn, False)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSaveRecipeConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                    End If

                Case "dataroute"
                    If Not fn.ToLower.EndsWith(".dataroute") Then fn = fn & ".DataRoute"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        OASConfig.EmitConfigSave(session.Username, "Data Route", fn)
                        ResultSet = OASDataRoute.SecureSaveDataRouteConfiguration(session.Username, session.CryptPassword, fn, False)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSaveDataRouteConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                    End If

                Case "report", "reports"
                    If Not fn.ToLower.EndsWith(".reports") Then fn = fn & ".Reports"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        OASConfig.EmitConfigSave(session.Username, "Reports", fn)
                        ' The report saver takes an empty string as its last argument, unlike the
                        ' False flag the other savers take.
                        ResultSet = OASReports.SecureSaveReportConfiguration(session.Username, session.CryptPassword, fn, "")
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSaveReportConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                    End If

                Case "security", "users"
                    If Not fn.ToLower.EndsWith(".security") Then fn = fn & ".Security"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        OASConfig.EmitConfigSave(session.Username, "Security", fn)
                        ' The security saver takes the False flag first, before the user name,
                        ' password and file name.
                        ResultSet = OASSecurity.SecureSaveSecurityConfiguration(False, session.Username, session.CryptPassword, fn)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSaveSecurityConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                    End If

                ' The OPC-system object types do not write an audit entry. They go through
                ' SecureSetOPCSystemsObject with an action name, and on the remote path that
                ' action name comes before fn in the argument array.
                Case "aeopcservers"
                    If Not fn.ToLower.EndsWith(".aeopcservers") Then fn = fn & ".AEOPCServers"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ResultSet = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "SaveAEOPCServersConfiguration", fn)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "SaveAEOPCServersConfiguration", fn}, networknode, ldc)
                    End If

                Case "udpbroadcast"
                    If Not fn.ToLower.EndsWith(".udpbroadcast") Then fn = fn & ".UDPBroadcast"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ResultSet = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "SaveUDPBroadcastConfiguration", fn)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "SaveUDPBroadcastConfiguration", fn}, networknode, ldc)
                    End If

                Case "udpreceive"
                    If Not fn.ToLower.EndsWith(".udpreceive") Then fn = fn & ".UDPReceive"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ResultSet = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "SaveUDPReceiveConfiguration", fn)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "SaveUDPReceiveConfiguration", fn}, networknode, ldc)
                    End If

                Case "ldc"
                    ' The "ldc" type stores its file with the .RemoteSCADAHosting extension and
                    ' uses the RemoteSCADAHostServers save action.
                    If Not fn.ToLower.EndsWith(".remotescadahosting") Then fn = fn & ".RemoteSCADAHosting"
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ResultSet = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "SaveRemoteSCADAHostServersConfiguration", fn)
                    Else
                        ResultSet = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "SaveRemoteSCADAHostServersConfiguration", fn}, networknode, ldc)
                    End If

                ' An unrecognised type is rejected with an ApplicationException before any save or
                ' remote call happens.
                Case Else
                    Dim errmsg As String = "Configuration type unknown"
                    If result IsNot Nothing AndAlso result.Length > 1 Then errmsg = DirectCast(result(1), String)
                    Throw New ApplicationException(errmsg)

            End Select
        End If

        ' A Nothing result, for example from a remote call that returned nothing, is reported as a
        ' network failure rather than as an empty success.
        If ResultSet Is Nothing Then Throw New RESTNetworkException

        ' The strings are copied into an object array. Element 0 is read as the status and element
        ' 1 as the message.
        Dim rs As New List(Of Object)
        For i = 0 To ResultSet.GetLength(0) - 1
            rs.Add(ResultSet(i))
        Next
        result = rs.ToArray

        ' The response starts as a successful save and is replaced below only when the status is
        ' not "Success".
        Dim response As New Response
        response.status = "OK"
        response.messages = New List(Of String) From {"SAVE COMPLETE"}

        ' Any status other than the exact string "Success" counts as a failure, and element 1 is
        ' then read as its message.
        If CStr(result(0)) <> "Success" Then 'this is the security status of the communications connected to the data source
            Dim msg As String = CStr(result(1))
            ' A security rejection becomes an empty 401 result instead of an ERROR body. Every
            ' other failure returns ERROR with the message from the save routine.
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            response.status = "ERROR"
            response.messages = New List(Of String) From {msg}
        End If

        ' The response object is sent as the body of the action result.
        Return New ObjectResult(response)

    End Function

    ''' <summary>
    ''' Loads a configuration file into the chosen subsystem, mirroring SaveConfiguration branch by
    ''' branch. There is no branch for a Nothing config, so a config object is required, and
    ''' config.Filename is read at once.
    ''' </summary>
    Public Shared Function LoadConfiguration(session As WebRESTSession, config As Messages.Config, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' Stays Nothing if no branch assigns it, which leads to the RESTNetworkException check
        ' after the Select.
        Dim ResultSet() As String = Nothing
        Dim result() As Object = Nothing

        ' The resolved path is the starting point for every branch, which then adds the type's
        ' extension if needed.
        Dim fn As String = ResolveConfigFilePath(config.Filename)

        ' Matching is done on the lower-cased type, with the same aliases and branches as the save
        ' path.
        Select Case config.ConfigType.ToLower

            Case "tags", "tag"
                If Not fn.ToLower.EndsWith(".tags") Then fn = fn & ".Tags"
                ' The load runs locally only when both networknode and ldc are blank; otherwise
                ' the same method name is called on the remote node/LDC.
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' The audit entry is written before the load, using the final path with its
                    ' extension.
                    OASConfig.EmitConfigLoad(session.Username, "Tags", fn)
                    ' The local loaders for tags and the other logged types take two False flags
                    ' after the file name.
                    ResultSet = OASTags.SecureLoadConfiguration(session.Username, session.CryptPassword, fn, False, False)
                Else
                    ' The remote load passes 1, "", the encrypted password and fn, the same layout
                    ' the typed save calls use.
                    ResultSet = RESTServiceModule.GetLDCData("SecureLoadConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                End If

            Case "datalog", "datalogging"
                If Not fn.ToLower.EndsWith(".datalog") Then fn = fn & ".DataLog"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    OASConfig.EmitConfigLoad(session.Username, "Data Logging", fn)
                    ResultSet = OASDataLog.SecureLoadDBConfiguration(session.Username, session.CryptPassword, fn, False, False)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureLoadDBConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                End If

            Case "alarmlog", "alarmlogging"
                If Not fn.ToLower.EndsWith(".alarmlog") Then fn = fn & ".AlarmLog"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    OASConfig.EmitConfigLoad(session.Username, "Alarm Logging", fn)
                    ResultSet = OASAlarmLog.SecureLoadAlarmDBConfiguration(session.Username, session.CryptPassword, fn, False, False)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureLoadAlarmDBConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                End If

            Case "alarmnotification"
                If Not fn.ToLower.EndsWith(".alarmnotification") Then fn = fn & ".AlarmNotification"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    OASConfig.EmitConfigLoad(session.Username, "Alarm Notification", fn)
                    ResultSet = OASAlarmNotification.SecureLoadAlarmNotificationConfiguration(session.Username, session.CryptPassword, fn, False, False)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureLoadAlarmNotificationConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                End If

            Case "recipe", "recipes"
                If Not fn.ToLower.EndsWith(".recipes") Then fn = fn & ".Recipes"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    OASConfig.EmitConfigLoad(session.Username, "Recipes", fn)
                    ResultSet = OASRecipes.SecureLoadRecipeConfiguration(session.Username, session.CryptPassword, fn, False, False)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureLoadRecipeConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                End If

            Case "dataroute"
                If Not fn.ToLower.EndsWith(".dataroute") Then fn = fn & ".DataRoute"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    OASConfig.EmitConfigLoad(session.Username, "Data Route", fn)
                    ResultSet = OASDataRoute.SecureLoadDataRouteConfiguration(session.Username, session.CryptPassword, fn, False, False)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureLoadDataRouteConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                End If

            Case "report", "reports"
                If Not fn.ToLower.EndsWith(".reports") Then fn = fn & ".Reports"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    OASConfig.EmitConfigLoad(session.Username, "Reports", fn)
                    ' The report loader takes False followed by an empty string as its trailing
                    ' arguments.
                    ResultSet = OASReports.SecureLoadReportConfiguration(session.Username, session.CryptPassword, fn, False, "")
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureLoadReportConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                End If

            Case "security", "users"
                If Not fn.ToLower.EndsWith(".security") Then fn = fn & ".Security"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    OASConfig.EmitConfigLoad(session.Username, "Security", fn)
                    ' The security loader takes only the user name, the encrypted password and the
                    ' file name.
                    ResultSet = OASSecurity.SecureLoadSecurityConfiguration(session.Username, session.CryptPassword, fn)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureLoadSecurityConfiguration", New Object() {1, "", session.CryptPassword, fn}, networknode, ldc)
                End If

            Case "aeopcservers"
                If Not fn.ToLower.EndsWith(".aeopcservers") Then fn = fn & ".AEOPCServers"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' The OPC-system object types use "Load…" action names through the same
                    ' SecureSetOPCSystemsObject entry point that saving uses, and write no audit
                    ' entry.
                    ResultSet = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "LoadAEOPCServersConfiguration", fn)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "LoadAEOPCServersConfiguration", fn}, networknode, ldc)
                End If

            Case "udpbroadcast"
                If Not fn.ToLower.EndsWith(".udpbroadcast") Then fn = fn & ".UDPBroadcast"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ResultSet = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "LoadUDPBroadcastConfiguration", fn)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "LoadUDPBroadcastConfiguration", fn}, networknode, ldc)
                End If

            Case "udpreceive"
                If Not fn.ToLower.EndsWith(".udpreceive") Then fn = fn & ".UDPReceive"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ResultSet = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "LoadUDPReceiveConfiguration", fn)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "LoadUDPReceiveConfiguration", fn}, networknode, ldc)
                End If

            Case "ldc"
                ' Loading for "ldc" looks for the .RemoteSCADAHosting extension, matching the name
                ' under which it was saved.
                If Not fn.ToLower.EndsWith(".remotescadahosting") Then fn = fn & ".RemoteSCADAHosting"
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ResultSet = OASNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "LoadRemoteSCADAHostServersConfiguration", fn)
                Else
                    ResultSet = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "LoadRemoteSCADAHostServersConfiguration", fn}, networknode, ldc)
                End If

            ' An unknown type is rejected before anything is loaded. result is still Nothing at
            ' this point, so the default message is used.
            Case Else
                Dim errmsg As String = "Configuration type unknown"
                If result IsNot Nothing AndAlso result.Length > 1 Then errmsg = DirectCast(result(1), String)
                Throw New ApplicationException(errmsg)

        End Select

        ' A Nothing result from the load or from the remote call is turned into a
        ' RESTNetworkException.
        If ResultSet Is Nothing Then Throw New RESTNetworkException

        ' The same status/message layout as in SaveConfiguration: element 0 is the status and
        ' element 1 is the message.
        Dim rs As New List(Of Object)
        For i = 0 To ResultSet.GetLength(0) - 1
            rs.Add(ResultSet(i))
        Next
        result = rs.ToArray

        Dim response As New Response
        response.status = "OK"
        response.messages = New List(Of String) From {"LOAD COMPLETE"}

        ' Only an exact "Success" status keeps the "LOAD COMPLETE" response; any other value
        ' switches to the failure handling.
        If CStr(result(0)) <> "Success" Then 'this is the security status of the communications connected to the data source
            Dim msg As String = CStr(result(1))
            ' A message containing "Invalid Security Access" returns a 401 with no body. Any other
            ' failure text is returned to the client as an ERROR message.
            If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            response.status = "ERROR"
            response.messages = New List(Of String) From {msg}
        End If

        ' The same response shape is returned as for a save, so clients can read OK or ERROR in
        ' the same way for both operations.
        Return New ObjectResult(response)

    End Function

End Class
End Namespace
