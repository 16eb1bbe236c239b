' Turns REST requests about data route groups into engine calls and maps the replies to HTTP
' results. When both networknode and ldc are blank, each method calls OASDataRoute directly with
' the session credentials. Otherwise it forwards the same operation by name through
' RESTServiceModule.GetLDCData, with an argument array that starts with 1 and an empty string.
' Replies are read with element 0 as "Success" or not and element 1 as the reason. A Nothing reply
' raises RESTNetworkException, a reason containing "Invalid Security Access" becomes a 401, and
' some other reason phrases become a 404.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
    Public Class DataRouteControllerCore

        ''' <summary>
        ''' Applies each group's parameter names and values in one engine call per group, with the
        ''' seventh local argument True. That flag, the last remote array element, the 404 mapping
        ''' and the message texts are the only differences from UpdateGroups. Groups are processed
        ''' in list order, and a failure in one group does not stop the rest. groups must not be
        ''' Nothing, because Count is read before anything else.
        ''' </summary>
        Public Shared Function CreateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of DataRoute), Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            'We want to look up the data in the oas engine. So pass in the action, look for tags, attribute, values to set, and with what to set them. 
            Dim errorMessages As New List(Of String)
            ' An empty list is reported in the response body with status ERROR, rather than as an
            ' UnauthorizedResult or NotFoundResult, and no engine call is made.
            If groups.Count < 1 Then
                Dim response As New Response
                response.status = "ERROR"
                response.messages = New List(Of String) From {"NO GROUPS DEFINED"}
                Return New ObjectResult(response)
            End If

            For Each group As DataRoute In groups
                ' GetNamesAndValues returns a pair: element 0 is the parameter names and element 1
                ' is the matching values. Here it is called before the Name check, so it also runs
                ' for unnamed groups, whose data is then discarded.
                Dim routeInfo = group.GetNamesAndValues

                Dim Result As String()

                Dim names As String() = routeInfo(0)
                Dim vals As Object() = routeInfo(1)

                If group.Name IsNot Nothing Then
                    Dim name As String = group.Name
                    ' `And` evaluates both tests. The local engine is used only when both are
                    ' blank, and a value in either one sends the call to the remote node.
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        Result = OASDataRoute.SecureSetDataRoute_Parameter_Values(session.Username, session.CryptPassword, names, vals, name, 2, True, False, False)
                    Else
                        ' The remote argument list keeps the local order of password, names,
                        ' values, route name and flag. It replaces the username with 1 and an
                        ' empty string and drops the 2 and the last two False flags.
                        Result = RESTServiceModule.GetLDCData("SecureSetDataRoute_Parameter_Values", {1, "", session.CryptPassword, names, vals, name, True}, networknode, ldc)
                    End If

                    If Result Is Nothing Then
                        ' A Nothing reply aborts the whole batch with an exception, and groups
                        ' earlier in the list have already been sent to the engine by then.
                        Throw New RESTNetworkException
                    End If

                    ' The failure is recorded with the group name in front, then the loop
                    ' continues. For example, group "Line1" with reason "bad tag" is stored as
                    ' "Line1 bad tag".
                    If Result(0) <> "Success" Then
                        errorMessages.Add(name & " " & Result(1))
                    End If
                Else
                    errorMessages.Add("Create group failed, name was not specified.")
                End If
            Next

            Dim response2 As New Response
            response2.status = "OK"
            response2.messages = New List(Of String) From {"CREATE COMPLETE"}
            ' Once any error is collected, the whole batch reports failure. A single message
            ' containing "Invalid Security Access" turns the result into a 401 even if other
            ' groups succeeded. Otherwise only the error messages are returned, with nothing
            ' listed for the groups that succeeded.
            If errorMessages.Count > 0 Then
                For Each m As String In errorMessages
                    If m.Contains("Invalid Security Access") Then
                        Return New UnauthorizedResult
                    End If
                Next
                response2.status = "ERROR"
                response2.messages = errorMessages
            End If

            Return New ObjectResult(response2)

        End Function

        ''' <summary>
        ''' Only the route name reaches the engine here, so none of the group's other fields are
        ''' sent by this method. A Nothing group is answered with an ERROR body before any call is
        ''' made.
        ''' </summary>
        Public Shared Function CreateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As DataRoute, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            Dim Result As String()
            If group Is Nothing Then
                Dim response As New Response
                response.status = "ERROR"
                response.messages = New List(Of String) From {"GROUP NOT DEFINED"}
                Return New ObjectResult(response)
            End If

            Dim routeName As String
            ' The name argument takes priority over the body's Name and is also written back into
            ' the group. For example, name "A" with group.Name "B" adds route "A" and leaves
            ' group.Name as "A". With name Nothing, the body's Name is used as is.
            If name Is Nothing Then
                routeName = group.Name
            Else
                routeName = name
                group.Name = name
            End If

            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                Result = OASDataRoute.SecureAddDataRoute(session.Username, session.CryptPassword, routeName, False, False)
            Else
                Result = RESTServiceModule.GetLDCData("SecureAddDataRoute", {1, "", session.CryptPassword, routeName}, networknode, ldc)
            End If

            ' The OK response is prepared first and changed only if the reply reports a failure. A
            ' Nothing reply throws before that response is used.
            Dim response2 As New Response
            response2.status = "OK"
            response2.messages = New List(Of String) From {"CREATE COMPLETE"}

            If Result Is Nothing Then
                Throw New RESTNetworkException
            End If

            ' Unlike the update and delete methods, a failed create maps only the security reason
            ' to 401. Every other reason, including a missing group, comes back as an ERROR body
            ' containing the engine's text.
            If Result(0) <> "Success" Then
                Dim reason = Result(1)
                If reason.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                End If

                response2.status = "ERROR"
                response2.messages = New List(Of String) From {reason}
            End If

            Return New ObjectResult(response2)
        End Function

        ''' <summary>
        ''' Batch form of UpdateGroup. It has the same loop and error collection as CreateGroups,
        ''' but the seventh local argument is False, and "does not exist" is also mapped, to a 404.
        ''' Unnamed groups are recorded as failures without calling GetNamesAndValues.
        ''' </summary>
        Public Shared Function UpdateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of DataRoute), Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            'We want to look up the data in the oas engine. So pass in the action, look for tags, attribute, values to set, and with what to set them. 
            Dim errorMessages As New List(Of String)
            If groups.Count < 1 Then
                Dim response As New Response
                response.status = "ERROR"
                response.messages = New List(Of String) From {"NO GROUPS DEFINED"}
                Return New ObjectResult(response)
            End If

            For Each group As DataRoute In groups
                If group.Name IsNot Nothing Then
                    Dim routeInfo = group.GetNamesAndValues

                    Dim Result As String()

                    Dim names As String() = routeInfo(0)
                    Dim vals As Object() = routeInfo(1)

                    Dim name As String = group.Name
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        Result = OASDataRoute.SecureSetDataRoute_Parameter_Values(session.Username, session.CryptPassword, names, vals, name, 2, False, False, False)
                    Else
                        Result = RESTServiceModule.GetLDCData("SecureSetDataRoute_Parameter_Values", {1, "", session.CryptPassword, names, vals, name, False}, networknode, ldc)
                    End If

                    If Result Is Nothing Then
                        Throw New RESTNetworkException
                    End If

                    If Result(0) <> "Success" Then
                        errorMessages.Add(name & " " & Result(1))
                    End If
                Else
                    errorMessages.Add("Update group failed, name was not specified.")
                End If
            Next

            Dim response2 As New Response
            response2.status = "OK"
            response2.messages = New List(Of String) From {"UPDATE COMPLETE"}
            If errorMessages.Count > 0 Then
                ' Messages are checked in list order, and the first one that matches either phrase
                ' decides the result. For example, if the first error says "does not exist" and
                ' the second says "Invalid Security Access", the caller gets a 404, not a 401.
                For Each m As String In errorMessages
                    If m.Contains("Invalid Security Access") Then
                        Return New UnauthorizedResult
                    End If
                    If m.Contains("does not exist") Then
                        Return New NotFoundResult()
                    End If
                Next

                response2.status = "ERROR"
                response2.messages = errorMessages
            End If

            Return New ObjectResult(response2)
        End Function

        ''' <summary>
        ''' Updates one group's parameters. The name override works as in CreateGroup, but here the
        ''' full name and value set is sent, not just the route name.
        ''' </summary>
        Public Shared Function UpdateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As DataRoute, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            Dim Result As String()
            If group Is Nothing Then
                Dim response As New Response
                response.status = "ERROR"
                response.messages = New List(Of String) From {"GROUP NOT DEFINED"}
                Return New ObjectResult(response)
            End If

            Dim routeName As String
            If name Is Nothing Then
                routeName = group.Name
            Else
                routeName = name
                group.Name = name
            End If

            ' The names and values are read after group.Name may have been overwritten by the name
            ' argument, so the override is already in the group when its data is collected.
            Dim routeInfo = group.GetNamesAndValues
            Dim names As String() = routeInfo(0)
            Dim vals As Object() = routeInfo(1)

            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                Result = OASDataRoute.SecureSetDataRoute_Parameter_Values(session.Username, session.CryptPassword, names, vals, routeName, 2, False, False, False)
            Else
                Result = RESTServiceModule.GetLDCData("SecureSetDataRoute_Parameter_Values", {1, "", session.CryptPassword, names, vals, routeName, False}, networknode, ldc)
            End If

            Dim response2 As New Response
            response2.status = "OK"
            response2.messages = New List(Of String) From {"UPDATE COMPLETE"}

            If Result Is Nothing Then
                Throw New RESTNetworkException
            End If

            If Result(0) <> "Success" Then
                Dim reason = Result(1)
                If reason.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                End If

                ' The check order matters: a reason containing both phrases yields 401, because
                ' the security check returns first.
                If reason.Contains("does not exist") Then
                    Return New NotFoundResult()
                End If

                response2.status = "ERROR"
                response2.messages = New List(Of String) From {reason}
            End If

            Return New ObjectResult(response2)
        End Function

        ''' <summary>
        ''' Removes a route by name. groupName is only a copy of name, so the local and remote paths
        ''' both send the same value.
        ''' </summary>
        Public Shared Function DeleteGroup(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            Dim groupName As String = name
            Dim Result As String()
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                Result = OASDataRoute.SecureRemoveDataRoute(session.Username, session.CryptPassword, groupName, False)
            Else
                Result = RESTServiceModule.GetLDCData("SecureRemoveDataRoute", {1, "", session.CryptPassword, name}, networknode, ldc)
            End If

            Dim response2 As New Response
            response2.status = "OK"
            response2.messages = New List(Of String) From {"DELETE COMPLETE"}

            If Result Is Nothing Then
                Throw New RESTNetworkException
            End If

            If Result(0) <> "Success" Then
                Dim reason = Result(1)
                If reason.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                End If

                ' An engine reason containing "Cannot Delete Data Route Group" is reported as a
                ' 404. Any other non-security reason is returned in an ERROR body.
                If reason.Contains("Cannot Delete Data Route Group") Then
                    Return New NotFoundResult()
                End If

                response2.status = "ERROR"
                response2.messages = New List(Of String) From {reason}
            End If

            Return New ObjectResult(response2)
        End Function

        ''' <summary>
        ''' Takes credentials directly rather than from a session. Because VB string `=` treats
        ''' Nothing as equal to "", a Nothing username or password also returns 401 here, before any
        ''' engine call.
        ''' </summary>
        Public Shared Function GetGroupProperties(ByVal un As String, ByVal cryptpassword As String, ByVal GetAllGroups As Boolean, ByVal name As String, ByVal networknode As String, ByVal ldc As String) As IActionResult

            If un = "" Or cryptpassword = "" Then
                Return New UnauthorizedResult()
            End If

            Dim Result As Object()

            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' GetAllGroups is passed straight to the engine. It later also decides how
                ' Result(2) is unpacked and whether a list or a single route is returned.
                Result = OASDataRoute.SecureGetDataRouteProperties(un, cryptpassword, name, 1, False, 1, GetAllGroups)
            Else
                Result = RESTServiceModule.GetLDCData("SecureGetDataRouteProperties", {1, "", cryptpassword, name, 1, GetAllGroups}, networknode, ldc)
            End If

            ' A reply with fewer than two elements is treated the same as no reply, since both the
            ' status and either the names or the reason are needed.
            If Result Is Nothing OrElse Result.Length < 2 Then
                Throw New RESTNetworkException
            End If
            ' On success, Result(1) holds the property names. Result(2) holds either an array of
            ' per-group replies (all groups) or one reply. A single reply is wrapped in a
            ' one-element array so the same loop handles both cases.
            If CStr(Result(0)) = "Success" Then
                Dim dataroutes As New List(Of DataRoute)
                Dim names As String() = CType(Result(1), String())
                Dim propertyResults As Object() = Nothing
                If GetAllGroups Then
                    propertyResults = CType(Result(2), Object())
                Else
                    propertyResults = New Object(0) {}
                    propertyResults(0) = Result(2)
                End If
                Dim response As Object()
                Dim property_values As Object()
                Dim properties As New Dictionary(Of String, Object)
                Dim i, index As Integer
                ' Maps each property name to its position in the value arrays. Blank names are
                ' skipped, and a repeated name keeps its first index. For example,
                ' {"Name","RouteActive","Name"} gives Name→0 and RouteActive→1.
                For i = 0 To names.GetLength(0) - 1
                    If names(i) <> "" AndAlso Not properties.ContainsKey(names(i)) Then
                        properties.Add(names(i), i)
                    End If
                Next
                ' Each reply has a status at element 0 and values at element 1, aligned with
                ' names. Replies without "Success" are skipped silently, so a single failed lookup
                ' ends as a 404 below.
                For Each response In propertyResults
                    If CStr(response(0)) = "Success" Then
                        property_values = CType(response(1), Object())
                        Dim route As New DataRoute()
                        ' A property is copied only if the engine listed its name and sent a
                        ' non-Nothing value. Anything else keeps the default value of a new
                        ' DataRoute.
                        If properties.ContainsKey("Name") Then
                            index = CInt(properties("Name"))
                            If property_values(index) IsNot Nothing Then route.Name = CStr(property_values(index))
                        End If
                        If properties.ContainsKey("RouteActive") Then
                            index = CInt(properties("RouteActive"))
                            If property_values(index) IsNot Nothing Then route.RouteActive = property_values(index)
                        End If
                        If properties.ContainsKey("UseTagValueToActivateRoute") Then
                            index = CInt(properties("UseTagValueToActivateRoute"))
                            If property_values(index) IsNot Nothing Then route.UseTagValueToActivateRoute = property_values(index)
                        End If
                        If properties.ContainsKey("TagForActivateRoute") Then
                            index = CInt(properties("TagForActivateRoute"))
                            If property_values(index) IsNot Nothing Then route.TagForActivateRoute = property_values(index)
                        End If
                        If properties.ContainsKey("RouteType") Then
                            index = CInt(properties("RouteType"))
                            If property_values(index) IsNot Nothing Then route.RouteType = property_values(index)
                        End If
                        If properties.ContainsKey("TagForEventDrivenRoute") Then
                            index = CInt(properties("TagForEventDrivenRoute"))
                            If property_values(index) IsNot Nothing Then route.TagForEventDrivenRoute = property_values(index)
                        End If
                        If properties.ContainsKey("EventDrivenDigitalRouteType") Then
                            index = CInt(properties("EventDrivenDigitalRouteType"))
                            If property_values(index) IsNot Nothing Then route.EventDrivenDigitalRouteType = property_values(index)
                        End If
                        If properties.ContainsKey("TimeOfDayToRouteData") Then
                            index = CInt(properties("TimeOfDayToRouteData"))
                            If property_values(index) IsNot Nothing Then route.TimeOfDayToRouteData = property_values(index)
                        End If
                        If properties.ContainsKey("RouteRate") Then
                            index = CInt(properties("RouteRate"))
                            If property_values(index) IsNot Nothing Then route.RouteRate = property_values(index)
                        End If
                        If properties.ContainsKey("UseTagValueForRouteRate") Then
                            index = CInt(properties("UseTagValueForRouteRate"))
                            If property_values(index) IsNot Nothing Then route.UseTagValueForRouteRate = property_values(index)
                        End If
                        If properties.ContainsKey("TagForRouteRate") Then
                            index = CInt(properties("TagForRouteRate"))
                            If property_values(index) IsNot Nothing Then route.TagForRouteRate = property_values(index)
                        End If
                        If properties.ContainsKey("DataRouteTags") Then
                            index = CInt(properties("DataRouteTags"))
                            If property_values(index) IsNot Nothing Then
                                ' Tags arrive as one flat array. Element 1 is the tag count n, and
                                ' six blocks of n entries follow from index 2. With n = 2,
                                ' destinations are at 2–3, UseSourceTag at 4–5, SourceTag at 6–7,
                                ' data types at 8–9, values at 10–11 and delays at 12–13. Element
                                ' 0 is not read.
                                Dim group_info = CType(property_values(index), Object())
                                Dim tagCnt As Integer = CInt(group_info(1))

                                Dim dataRouteFields As New List(Of DataRouteField)
                                For n As Integer = 0 To tagCnt - 1
                                    Dim drTag As New DataRouteField()
                                    drTag.DestinationTag = CStr(group_info(n + 2))
                                    drTag.UseSourceTag = group_info(n + tagCnt + 2)
                                    drTag.SourceTag = group_info(n + tagCnt * 2 + 2)
                                    drTag.SourceDataType = group_info(n + tagCnt * 3 + 2)
                                    drTag.SourceValue = group_info(n + tagCnt * 4 + 2)
                                    drTag.DelayTime = group_info(n + tagCnt * 5 + 2)

                                    dataRouteFields.Add(drTag)
                                Next
                                route.DataRouteTags = dataRouteFields
                            Else
                                'If we don't have a group, but requested details, include a default
                                If name = "return_defaults" Then
                                    ' When the engine returns no tag data and the requested name
                                    ' is the literal "return_defaults", a single example field is
                                    ' added to act as a template.
                                    Dim dataRouteFields As New List(Of DataRouteField)

                                    Dim drTag As New DataRouteField()
                                    drTag.DestinationTag = "Example.DestinationTag.Value"
                                    drTag.UseSourceTag = False
                                    drTag.SourceTag = "Example.SourceTag.Value"
                                    drTag.SourceDataType = "Double"
                                    drTag.SourceValue = 0
                                    drTag.DelayTime = 0

                                    dataRouteFields.Add(drTag)
                                    route.DataRouteTags = dataRouteFields
                                End If

                            End If
                        End If
                        'Add only dataroutes that were found
                        dataroutes.Add(route)
                    End If
                Next
                ' The all-groups request returns the list, even when it is empty. A single-group
                ' request returns its one route, or a 404 when the engine's reply was not
                ' "Success".
                If GetAllGroups Then
                    Return New ObjectResult(dataroutes)
                ElseIf dataroutes.Count = 0 Then
                    Return New NotFoundResult()
                Else
                    Return New ObjectResult(dataroutes(0))
                End If
            Else
                Dim reason As String = CStr(Result(1))
                ' MapEngineError gets the first chance to turn the engine's failure text into an
                ' HTTP result. When it returns Nothing, the raw reason is raised as a general
                ' exception.
                Dim err = RESTServiceModule.MapEngineError(reason, True)
                If err IsNot Nothing Then
                    Return err
                Else
                    Throw New Exception(reason)
                End If
            End If
        End Function

        ''' <summary>
        ''' Passes the engine's analysis for the named route back as a 200 response without changing
        ''' it. Unlike the other methods, it does not look for a "Success" status, so
        ''' engine-reported failures are returned as ordinary content.
        ''' </summary>
        Public Shared Function RouteAnalysis(session As WebRESTSession, name As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

            Dim result As Object

            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                result = OASDataRoute.SecureGetRouteAnalysis(session.Username, session.CryptPassword, name)
            Else
                result = RESTServiceModule.GetLDCData("SecureGetRouteAnalysis", {1, "", session.CryptPassword, name}, networknode, ldc)
            End If

            ' Only a Nothing reply is treated as an error, and it raises RESTNetworkException as
            ' in the other methods.
            If result Is Nothing Then
                Throw New RESTNetworkException
            Else
                Return New OkObjectResult(result)
            End If

        End Function

    End Class

End Namespace
