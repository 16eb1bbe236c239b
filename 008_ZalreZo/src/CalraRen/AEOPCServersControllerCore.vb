' Turns REST requests into calls on the OPCSystems A&E server configuration API and turns the
' string-array replies back into ASP.NET Core action results. Each write method builds a
' positional parameter array from a Messages.AEOPCServers. It then calls SecureSetOPCSystemsObject
' locally, or routes the same call through GetLDCData when a network node or LDC is given. A reply
' is read as element 0 being "Success" or not, with element 1 holding the error text. Substrings
' of that text choose between 401, 404 and an ERROR body. GetGroupProperties runs the reverse
' path, rebuilding objects from parallel name and value arrays, and the two CSV methods wrap local
' import and export helpers behind a user check.
Imports System.IO
Imports System.Text
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages
Imports ZalreZo.RESTServiceModule

Namespace CalraRen
    ''' <summary>Static core for OPCSystems (Classic + UA) A&amp;E server groups (group create, update, delete)</summary>
    Public Class AEOPCServersControllerCore


        ''' <summary>
        ''' Adds each group in the list in turn and collects per-group failures instead of stopping
        ''' at the first one. Only a Nothing reply aborts the batch, by throwing
        ''' RESTNetworkException. Groups sent before that point are not rolled back by anything
        ''' here.
        ''' </summary>
        Public Shared Function CreateGroups(session As WebRESTSession, groups As List(Of Messages.AEOPCServers), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            Dim list_errors As New List(Of String)
            Dim ex_class As AEOPCServers
            ' An empty list is answered with an ERROR body. A Nothing list throws here instead,
            ' because Count is read without a check.
            If (groups.Count < 1) Then
                Return New ObjectResult(New Response With {
                   .status = "ERROR",
                   .messages = New List(Of String)(New String() {"NO GROUPS DEFINED"})
                       })
            End If
            For Each ex_class In groups
                Dim results() As String
                ' OPCClassicServer serves as the group's name. A group without it is never sent
                ' and only adds a generic error line, so the other groups still go through.
                If ex_class.OPCClassicServer IsNot Nothing Then
                    ' The order of this array must match what AddAEOPCServer expects, so adding or
                    ' moving a field shifts every argument after it. The literal False between
                    ' IncludeCurrentStateInAlarmText and OPCUAUsername is sent whatever the
                    ' request holds.
                    Dim set_params() As Object = {13, ex_class.OPCClassicServer, ex_class.ClassicIncludeBlankConditions, ex_class.ClassicOPC, ex_class.OPCUAServerURL, ex_class.OPCUAUseSecurity, ex_class.OPCUADomainNameSecurityOverride, ex_class.AlarmGroupStaticName, ex_class.AlarmGroupSource, ex_class.AlarmType, ex_class.IncludeSourceNameInAlarmText, ex_class.IncludeConditionNameInAlarmText, ex_class.IncludeMessageInAlarmText, ex_class.IncludeCurrentStateInAlarmText, False, ex_class.OPCUAUsername, ex_class.OPCUAPassword, ex_class.OPCUAIncludeEvents, ex_class.OPCUAEndPoint, ex_class.AllowInvalidCertificate, ex_class.IncludeSourceNameInDocument, ex_class.IncludeConditionNameInDocument, ex_class.OPCUAAuthenticationType, ex_class.OPCUAPFXCertificateFilePath, ex_class.OPCUAPFXCertificatePassword, ex_class.ConditionRefresh, ex_class.IdType, ex_class.NodeId, ex_class.NamespaceIndex}
                    ' When both networknode and ldc are blank, the call is made locally. If either
                    ' one is set, the call is wrapped for GetLDCData with the target method name
                    ' and its own argument array.
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        results = SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "AddAEOPCServer", set_params)
                    Else
                        ' GetLDCData returns Object, so the reply is cast to String(). The wrapped
                        ' argument list carries 1 and an empty string ahead of the crypt password,
                        ' not the session username.
                        results = CType(GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "AddAEOPCServer", set_params}, networknode, ldc), String())
                    End If
                    ' A missing reply counts as a transport failure and ends the whole request,
                    ' throwing away the errors collected so far.
                    If results Is Nothing Then Throw New RESTNetworkException
                    If results(0) <> "Success" Then
                        ' Only element 1 of a failed reply is kept. The server name is prefixed so
                        ' batch errors can be told apart, for example "Server: Boiler1 <reply
                        ' text>".
                        list_errors.Add("Server: " & CStr(ex_class.OPCClassicServer) & " " & results(1))
                    End If
                Else
                    list_errors.Add("Create group failed, name was not specified.")
                End If
            Next

            Dim resp As Response = New Response With {
                .status = "OK",
              .messages = New List(Of String)(New String() {"CREATE COMPLETE"})
            }

            'check for errors
            If list_errors.Count > 0 Then
                ' A single security failure anywhere turns the whole batch into 401, even when
                ' other groups succeeded or failed for other reasons. The test is a case-sensitive
                ' substring match on the reply text.
                For Each errstr In list_errors
                    If errstr.Contains("Invalid Security Access") Then
                        Return New UnauthorizedResult
                    End If
                Next
                ' In every other error case the status becomes ERROR and the collected lines
                ' replace CREATE COMPLETE, so groups that succeeded are not mentioned.
                resp.status = "ERROR"
                resp.messages = list_errors
            End If

            Return New ObjectResult(resp)
        End Function

        ''' <summary>
        ''' Single-group form of CreateGroups. The route name fills OPCClassicServer only when the
        ''' body leaves it Nothing, so a name given in the body wins over the route value.
        ''' </summary>
        Public Shared Function CreateGroup(session As WebRESTSession, name As String, group As Messages.AEOPCServers, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            Dim results() As String
            If group Is Nothing Then
                Return New ObjectResult(New Messages.Response With {
                   .status = "ERROR",
                   .messages = New List(Of String)(New String() {"GROUP NOT DEFINED"})
                       })
            End If

            If group.OPCClassicServer Is Nothing Then
                group.OPCClassicServer = name
            End If

            ' After the fallback above, this is false only when both the body field and name are
            ' Nothing. In that case results stays unassigned and the Nothing check below throws
            ' RESTNetworkException.
            If group.OPCClassicServer IsNot Nothing Then
                Dim set_params() As Object = {13, group.OPCClassicServer, group.ClassicIncludeBlankConditions, group.ClassicOPC, group.OPCUAServerURL, group.OPCUAUseSecurity, group.OPCUADomainNameSecurityOverride, group.AlarmGroupStaticName, group.AlarmGroupSource, group.AlarmType, group.IncludeSourceNameInAlarmText, group.IncludeConditionNameInAlarmText, group.IncludeMessageInAlarmText, group.IncludeCurrentStateInAlarmText, False, group.OPCUAUsername, group.OPCUAPassword, group.OPCUAIncludeEvents, group.OPCUAEndPoint, group.AllowInvalidCertificate, group.IncludeSourceNameInDocument, group.IncludeConditionNameInDocument, group.OPCUAAuthenticationType, group.OPCUAPFXCertificateFilePath, group.OPCUAPFXCertificatePassword, group.ConditionRefresh, group.IdType, group.NodeId, group.NamespaceIndex}
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    results = SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "AddAEOPCServer", set_params)
                Else
                    results = CType(GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "AddAEOPCServer", set_params}, networknode, ldc), String())
                End If
            End If

            Dim resp As Messages.Response = New Messages.Response With {
                .status = "OK",
              .messages = New List(Of String)(New String() {"CREATE COMPLETE"})
            }

            'check for errors
            If results Is Nothing Then Throw New RESTNetworkException
            ' Unlike the batch path, the error text is returned without the server name. Only the
            ' security case is mapped to a status code here.
            If results(0) <> "Success" Then
                Dim errstr As String = results(1)
                If errstr.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                Else
                    resp.status = "ERROR"
                    resp.messages = New List(Of String)(New String() {errstr})
                End If

            End If

            Return New ObjectResult(resp)
        End Function

        ''' <summary>
        ''' Batch update through the AEOPCServer target. The flow matches CreateGroups, except that
        ''' the parameter array also carries AttributesToLog and a "does not exist" reply maps to
        ''' 404.
        ''' </summary>
        Public Shared Function UpdateGroups(session As WebRESTSession, groups As List(Of Messages.AEOPCServers), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            Dim list_errors As New List(Of String)
            Dim ex_class As AEOPCServers
            If (groups.Count < 1) Then
                Return New ObjectResult(New Response With {
                   .status = "ERROR",
                   .messages = New List(Of String)(New String() {"NO GROUPS DEFINED"})
                       })
            End If

            For Each ex_class In groups
                Dim results() As String
                If ex_class.OPCClassicServer IsNot Nothing Then
                    Dim ex_class_OPCClassicServer As String = CStr(ex_class.OPCClassicServer)
                    ' This array starts with 7 instead of 13 and puts AttributesToLog right after
                    ' the name, so every later field sits one slot further on than in the create
                    ' array.
                    Dim set_params() As Object = {7, ex_class.OPCClassicServer, ex_class.AttributesToLog, ex_class.ClassicIncludeBlankConditions, ex_class.ClassicOPC, ex_class.OPCUAServerURL, ex_class.OPCUAUseSecurity, ex_class.OPCUADomainNameSecurityOverride, ex_class.AlarmGroupStaticName, ex_class.AlarmGroupSource, ex_class.AlarmType, ex_class.IncludeSourceNameInAlarmText, ex_class.IncludeConditionNameInAlarmText, ex_class.IncludeMessageInAlarmText, ex_class.IncludeCurrentStateInAlarmText, False, ex_class.OPCUAUsername, ex_class.OPCUAPassword, ex_class.OPCUAIncludeEvents, ex_class.OPCUAEndPoint, ex_class.AllowInvalidCertificate, ex_class.IncludeSourceNameInDocument, ex_class.IncludeConditionNameInDocument, ex_class.OPCUAAuthenticationType, ex_class.OPCUAPFXCertificateFilePath, ex_class.OPCUAPFXCertificatePassword, ex_class.ConditionRefresh, ex_class.IdType, ex_class.NodeId, ex_class.NamespaceIndex}
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        results = SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "AEOPCServer", set_params)
                    Else
                        results = CType(GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "AEOPCServer", set_params}, networknode, ldc), String())
                    End If
                    If results Is Nothing Then Throw New RESTNetworkException
                    If results(0) <> "Success" Then
                        ' Error lines here carry the bare server name, without the "Server: "
                        ' prefix that CreateGroups adds.
                        list_errors.Add(ex_class_OPCClassicServer & " " & results(1))
                    End If
                Else
                    list_errors.Add("Update group failed, name was not specified.")
                End If
            Next

            Dim resp As Response = New Response With {
               .status = "OK",
              .messages = New List(Of String)(New String() {"UPDATE COMPLETE"})
                   }

            'check for errors
            If list_errors.Count > 0 Then
                'check for not exist errors first
                For Each errstr In list_errors
                    ' The first message matching either substring decides the result, so list
                    ' order matters: a not-found on an earlier group returns 404 even if a later
                    ' group lacked access. The lowercase "does not exist" is matched
                    ' case-sensitively, while DeleteGroup and GetGroupProperties look for "Does
                    ' Not Exist".
                    If errstr.Contains("Invalid Security Access") Then
                        Return New UnauthorizedResult
                    ElseIf errstr.Contains("does not exist") Then
                        Return New NotFoundResult
                    End If
                Next
                resp.status = "ERROR"
                resp.messages = list_errors
            End If

            Return New ObjectResult(resp)
        End Function

        ''' <summary>
        ''' Single-group update with the same name fallback and reply handling as CreateGroup, plus
        ''' a 404 when the reply text contains "does not exist".
        ''' </summary>
        Public Shared Function UpdateGroup(session As WebRESTSession, name As String, group As Messages.AEOPCServers, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            Dim results() As String
            If group Is Nothing Then
                Return New ObjectResult(New Messages.Response With {
                   .status = "ERROR",
                   .messages = New List(Of String)(New String() {"GROUP NOT DEFINED"})
                       })
            End If

            If group.OPCClassicServer Is Nothing Then
                group.OPCClassicServer = name
            End If

            If group.OPCClassicServer IsNot Nothing Then
                Dim group_ocps As String = CStr(group.OPCClassicServer)
                ' The same positional layout as UpdateGroups: leading 7, then the name, then
                ' AttributesToLog, then the fields shared with the create array.
                Dim set_params() As Object = {7, group.OPCClassicServer, group.AttributesToLog, group.ClassicIncludeBlankConditions, group.ClassicOPC, group.OPCUAServerURL, group.OPCUAUseSecurity, group.OPCUADomainNameSecurityOverride, group.AlarmGroupStaticName, group.AlarmGroupSource, group.AlarmType, group.IncludeSourceNameInAlarmText, group.IncludeConditionNameInAlarmText, group.IncludeMessageInAlarmText, group.IncludeCurrentStateInAlarmText, False, group.OPCUAUsername, group.OPCUAPassword, group.OPCUAIncludeEvents, group.OPCUAEndPoint, group.AllowInvalidCertificate, group.IncludeSourceNameInDocument, group.IncludeConditionNameInDocument, group.OPCUAAuthenticationType, group.OPCUAPFXCertificateFilePath, group.OPCUAPFXCertificatePassword, group.ConditionRefresh, group.IdType, group.NodeId, group.NamespaceIndex}
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    results = SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "AEOPCServer", set_params)
                Else
                    results = CType(GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "AEOPCServer", set_params}, networknode, ldc), String())
                End If
            End If

            Dim resp As Messages.Response = New Messages.Response With {
                .status = "OK",
              .messages = New List(Of String)(New String() {"UPDATE COMPLETE"})
            }

            'check for errors
            If results Is Nothing Then Throw New RESTNetworkException
            If results(0) <> "Success" Then
                Dim errstr As String = results(1)
                If errstr.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                ElseIf errstr.Contains("does not exist") Then
                    Return New NotFoundResult
                Else
                    resp.status = "ERROR"
                    resp.messages = New List(Of String)(New String() {errstr})
                End If

            End If

            Return New ObjectResult(resp)
        End Function

        ''' <summary>
        ''' Deletes by name alone with the argument array {1, name}. No lookup happens first, so a
        ''' missing group is reported only through the reply text, which maps to 404 when it
        ''' contains "Does Not Exist".
        ''' </summary>
        Public Shared Function DeleteGroup(session As WebRESTSession, name As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            Dim results() As String
            Dim set_params() As Object = {1, name}
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                results = SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "DeleteAEOPCServer", set_params)
            Else
                results = CType(GetLDCData("SecureSetOPCSystemsObject", New Object() {1, "", session.CryptPassword, "DeleteAEOPCServer", set_params}, networknode, ldc), String())
            End If
            ' The OK response is built before the reply is checked and is returned unchanged when
            ' element 0 is "Success".
            Dim resp As Response = New Response With {
                .status = "OK",
              .messages = New List(Of String)(New String() {"DELETE COMPLETE"})
            }

            'check for errors
            If results Is Nothing Then Throw New RESTNetworkException
            If results(0) <> "Success" Then
                Dim errstr As String = results(1)
                If errstr.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                ElseIf errstr.Contains("Does Not Exist") Then
                    Return New NotFoundResult
                Else
                    resp.status = "ERROR"
                    resp.messages = New List(Of String)(New String() {errstr})
                End If

            End If

            Return New ObjectResult(resp)
        End Function

        ''' <summary>
        ''' Unlike the write methods, this takes a raw username and crypt password instead of a
        ''' session, and an empty username returns 401 before any call. With GetAllGroups set, the
        ''' reply holds server names, property names and one value set per server. Otherwise name
        ''' selects one group, and the reply holds property names and a single value set.
        ''' </summary>
        Public Shared Function GetGroupProperties(un As String, cryptpassword As String, GetAllGroups As Boolean, name As String, networknode As String, ldc As String) As IActionResult
            If un = "" Then
                Return New UnauthorizedResult
            End If
            Dim data_pull() As Object
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' The local call passes name, 1, False, 1 and GetAllGroups. The remote form sends
                ' a shorter list of name, 1 and GetAllGroups after the crypt password.
                data_pull = SecureGetAEOPCServersProperties(un, cryptpassword, name, 1, False, 1, GetAllGroups)
            Else
                data_pull = GetLDCData("SecureGetAEOPCServersProperties", New Object() {1, "", cryptpassword, name, 1, GetAllGroups}, networknode, ldc)
            End If

            ' At least two elements are needed to read the status plus either the error text or
            ' the first payload item.
            If data_pull Is Nothing OrElse data_pull.Length < 2 Then Throw New RESTNetworkException
            If CStr(data_pull(0)) = "Success" Then
                Dim servers As New List(Of AEOPCServers)
                Dim server_names() As String
                Dim props() As String
                Dim prop_values() As Object
                If GetAllGroups Then
                    ' Object elements are assigned straight into typed arrays, which compiles only
                    ' with Option Strict Off. A reply of a different shape fails here with a cast
                    ' error.
                    server_names = data_pull(1)
                    props = data_pull(2)
                    prop_values = data_pull(3)
                Else
                    ' The single-group reply is reshaped to match the all-groups case, with one
                    ' server name (the requested name) and one value set, so the loop below serves
                    ' both modes.
                    ReDim server_names(0)
                    server_names(0) = name
                    props = data_pull(1)
                    ReDim prop_values(0)
                    prop_values(0) = data_pull(2)
                End If
                Dim relative_index As Integer
                Dim prop_index As Integer
                ' Maps each property name to its column in every value set. For example, props
                ' {"ClassicOPC", "", "AlarmType"} gives ClassicOPC at 0 and AlarmType at 2. Blank
                ' names are skipped, and for a duplicate name only its first column is kept.
                Dim dict_property_indexes As New Dictionary(Of String, Object)
                For relative_index = 0 To props.GetLength(0) - 1
                    If props(relative_index) <> "" Then
                        If Not dict_property_indexes.ContainsKey(props(relative_index)) Then
                            dict_property_indexes.Add(props(relative_index), relative_index)
                        End If
                    End If
                Next

                Dim group_values() As Object
                Dim values() As Object
                ' Each value set is itself {status, values()}. A set whose status is not "Success"
                ' is skipped without any message, so the result can hold fewer servers than names.
                For tag_index = 0 To prop_values.GetLength(0) - 1
                    group_values = prop_values(tag_index)
                    If CStr(group_values(0)) = "Success" Then
                        values = group_values(1)

                        Dim group As New Messages.AEOPCServers
                        ' The placeholder name return_defaults is reported back as an empty
                        ' OPCClassicServer.
                        If server_names(tag_index) = "return_defaults" Then
                            group.OPCClassicServer = ""
                        Else
                            group.OPCClassicServer = server_names(tag_index)
                        End If
                        ' A property is copied only if the reply listed it and its value is not
                        ' Nothing. Absent or null properties keep whatever AEOPCServers sets by
                        ' default.
                        If dict_property_indexes.ContainsKey("ClassicOPC") Then
                            prop_index = dict_property_indexes("ClassicOPC")
                            If values(prop_index) IsNot Nothing Then group.ClassicOPC = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("OPCUAServerURL") Then
                            prop_index = dict_property_indexes("OPCUAServerURL")
                            If values(prop_index) IsNot Nothing Then group.OPCUAServerURL = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("OPCUAEndPoint") Then
                            prop_index = dict_property_indexes("OPCUAEndPoint")
                            If values(prop_index) IsNot Nothing Then group.OPCUAEndPoint = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("OPCUAAuthenticationType") Then
                            prop_index = dict_property_indexes("OPCUAAuthenticationType")
                            If values(prop_index) IsNot Nothing Then group.OPCUAAuthenticationType = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("OPCUAUsername") Then
                            prop_index = dict_property_indexes("OPCUAUsername")
                            If values(prop_index) IsNot Nothing Then group.OPCUAUsername = values(prop_index)
                        End If

                        ' The OPC UA password is copied only when the request itself named
                        ' return_defaults. This tests the requested name, not server_names, so in
                        ' all-groups mode it depends on what name was passed in.
                        If name = "return_defaults" Then
                            If dict_property_indexes.ContainsKey("OPCUAPassword") Then
                                prop_index = dict_property_indexes("OPCUAPassword")
                                If values(prop_index) IsNot Nothing Then group.OPCUAPassword = values(prop_index)
                            End If
                        End If

                        If dict_property_indexes.ContainsKey("OPCUAPFXCertificateFilePath") Then
                            prop_index = dict_property_indexes("OPCUAPFXCertificateFilePath")
                            If values(prop_index) IsNot Nothing Then group.OPCUAPFXCertificateFilePath = values(prop_index)
                        End If

                        ' The PFX certificate password follows the same rule: it is filled only
                        ' for a return_defaults request.
                        If name = "return_defaults" Then
                            If dict_property_indexes.ContainsKey("OPCUAPFXCertificatePassword") Then
                                prop_index = dict_property_indexes("OPCUAPFXCertificatePassword")
                                If values(prop_index) IsNot Nothing Then group.OPCUAPFXCertificatePassword = values(prop_index)
                            End If
                        End If
                        If dict_property_indexes.ContainsKey("OPCUAUseSecurity") Then
                            prop_index = dict_property_indexes("OPCUAUseSecurity")
                            If values(prop_index) IsNot Nothing Then group.OPCUAUseSecurity = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("OPCUADomainNameSecurityOverride") Then
                            prop_index = dict_property_indexes("OPCUADomainNameSecurityOverride")
                            If values(prop_index) IsNot Nothing Then group.OPCUADomainNameSecurityOverride = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("AllowInvalidCertificate") Then
                            prop_index = dict_property_indexes("AllowInvalidCertificate")
                            If values(prop_index) IsNot Nothing Then group.AllowInvalidCertificate = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("IdType") Then
                            prop_index = dict_property_indexes("IdType")
                            If values(prop_index) IsNot Nothing Then group.IdType = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("NodeId") Then
                            prop_index = dict_property_indexes("NodeId")
                            If values(prop_index) IsNot Nothing Then group.NodeId = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("NamespaceIndex") Then
                            prop_index = dict_property_indexes("NamespaceIndex")
                            If values(prop_index) IsNot Nothing Then group.NamespaceIndex = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("AlarmGroupSource") Then
                            prop_index = dict_property_indexes("AlarmGroupSource")
                            If values(prop_index) IsNot Nothing Then group.AlarmGroupSource = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("AlarmGroupStaticName") Then
                            prop_index = dict_property_indexes("AlarmGroupStaticName")
                            If values(prop_index) IsNot Nothing Then group.AlarmGroupStaticName = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("AlarmType") Then
                            prop_index = dict_property_indexes("AlarmType")
                            If values(prop_index) IsNot Nothing Then group.AlarmType = values(prop_index)
                        End If

                        If dict_property_indexes.ContainsKey("IncludeSourceNameInAlarmText") Then
                            prop_index = dict_property_indexes("IncludeSourceNameInAlarmText")
                            If values(prop_index) IsNot Nothing Then group.IncludeSourceNameInAlarmText = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("IncludeConditionNameInAlarmText") Then
                            prop_index = dict_property_indexes("IncludeConditionNameInAlarmText")
                            If values(prop_index) IsNot Nothing Then group.IncludeConditionNameInAlarmText = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("IncludeMessageInAlarmText") Then
                            prop_index = dict_property_indexes("IncludeMessageInAlarmText")
                            If values(prop_index) IsNot Nothing Then group.IncludeMessageInAlarmText = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("IncludeCurrentStateInAlarmText") Then
                            prop_index = dict_property_indexes("IncludeCurrentStateInAlarmText")
                            If values(prop_index) IsNot Nothing Then group.IncludeCurrentStateInAlarmText = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("IncludeSourceNameInDocument") Then
                            prop_index = dict_property_indexes("IncludeSourceNameInDocument")
                            If values(prop_index) IsNot Nothing Then group.IncludeSourceNameInDocument = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("IncludeConditionNameInDocument") Then
                            prop_index = dict_property_indexes("IncludeConditionNameInDocument")
                            If values(prop_index) IsNot Nothing Then group.IncludeConditionNameInDocument = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("ConditionRefresh") Then
                            prop_index = dict_property_indexes("ConditionRefresh")
                            If values(prop_index) IsNot Nothing Then group.ConditionRefresh = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("AttributesToLog") Then
                            prop_index = dict_property_indexes("AttributesToLog")
                            ' This is the only property with an explicit fallback: a Nothing value
                            ' becomes an empty String array instead of leaving the default.
                            If values(prop_index) IsNot Nothing Then
                                group.AttributesToLog = CType(values(prop_index), String())
                            Else
                                Dim str_ar() As String = {}
                                group.AttributesToLog = str_ar
                            End If
                        End If
                        If dict_property_indexes.ContainsKey("ClassicIncludeBlankConditions") Then
                            prop_index = dict_property_indexes("ClassicIncludeBlankConditions")
                            If values(prop_index) IsNot Nothing Then group.ClassicIncludeBlankConditions = values(prop_index)
                        End If
                        If dict_property_indexes.ContainsKey("OPCUAIncludeEvents") Then
                            prop_index = dict_property_indexes("OPCUAIncludeEvents")
                            If values(prop_index) IsNot Nothing Then group.OPCUAIncludeEvents = values(prop_index)
                        End If
                        servers.Add(group)
                    End If
                Next
                ' All-groups mode returns the list even when it is empty. Single mode returns 404
                ' when its one value set was not "Success", and the bare object otherwise.
                If GetAllGroups Then
                    Return New ObjectResult(servers)
                ElseIf servers.Count = 0 Then
                    Return New NotFoundResult
                Else
                    Return New ObjectResult(servers(0))
                End If
            Else
                ' On failure, element 1 is the error text. Anything other than the security or
                ' not-found cases escapes as a plain Exception carrying that text.
                Dim errstr = CStr(data_pull(1))
                If errstr.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                ElseIf errstr.Contains("Does Not Exist") Then
                    Return New NotFoundResult
                Else
                    Throw New Exception(errstr)
                End If
            End If
        End Function


        ''' <summary>
        ''' Returns CSV text instead of an action result, so an invalid user surfaces as
        ''' UnauthorizedAccessException for the caller to handle. The header line is always written,
        ''' and a helper reply whose first element is "Error" yields the header alone.
        ''' </summary>
        Public Shared Function ExportCSVAEOPC(session As WebRESTSession) As String
            Dim connection_name = ""
            ' The BrowseOPCServers permission is the one checked here, and import checks the same
            ' one.
            If Not ValidUserID(session.Username, session.CryptPassword, "BrowseOPCServers", connection_name, False) Then Throw New UnauthorizedAccessException
            Dim header As String = localAEOPCServerCSVHeaderString()
            Dim device_items() As String = localGetCSVAEOPCServers()
            Dim sb As StringBuilder = New StringBuilder()
            'header
            sb.AppendLine(header)
            If device_items IsNot Nothing Then
                If device_items.Length > 0 AndAlso device_items(0) = "Error" Then
                    'do nothing
                Else
                    For Each item In device_items
                        ' Any line equal to "Success" is treated as a status marker and dropped
                        ' wherever it appears. Every other line is copied as it stands.
                        If item <> "Success" Then sb.AppendLine(item)
                    Next
                End If
            End If
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Reads the whole request body as text, splits it into lines and passes them to
        ''' localCSVImportAEOPCServers. Unlike export, a failed user check returns 401 directly
        ''' instead of throwing.
        ''' </summary>
        Public Shared Function ImportCSVAEOPC(session As WebRESTSession, body As Stream) As IActionResult
            Dim connection_name = ""
            If Not ValidUserID(session.Username, session.CryptPassword, "BrowseOPCServers", connection_name, False) Then Return New UnauthorizedResult
            ' Closing the reader also closes the body stream it wraps, so the body cannot be read
            ' again after this.
            Dim sr As StreamReader = New StreamReader(body)
            Dim data As String = sr.ReadToEnd()
            sr.Close()
            ' Splitting on CR and LF separately with RemoveEmptyEntries handles both Windows and
            ' Unix line endings and drops blank lines. For example, "a" CR LF CR LF "b" gives
            ' {"a", "b"}. Lines holding only spaces are kept.
            Dim device_items() As String = localCSVImportAEOPCServers(data.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
            If device_items Is Nothing OrElse device_items.Length < 1 Then Throw New RESTNetworkException
            Dim list_errors As List(Of String) = New List(Of String)
            ' The status is taken from element 0 up front. On success, messages is the same list
            ' filled below, so every element after the status comes back as a message while the
            ' status stays OK.
            Dim resp As Response = New Response With {
                .status = If(device_items(0) = "Success", "OK", "ERROR"),
                .messages = list_errors
            }
            If device_items(0) = "Success" Then
                For i = 1 To device_items.Length - 1
                    list_errors.Add(device_items(i))
                Next
            Else
                resp.status = "ERROR"
                ' On failure only element 1 is reported, or "Import failed" when the reply holds
                ' nothing but the status.
                resp.messages = New List(Of String)(New String() {If(device_items.Length > 1, device_items(1), "Import failed")})
            End If
            Return New ObjectResult(resp)
        End Function
    End Class

End Namespace
