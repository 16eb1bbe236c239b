' Implements the server side of a set of MCP tools: reading live tag values, reading tag
' properties and alarm limits, browsing the tag tree, reporting system status, listing alarms and
' fetching trend data. Each handler takes the JSON-RPC request id, the tool arguments and an
' authenticated session, and passes the session's username and encrypted password to the OAS tag,
' group, alarm or web-communication calls. Results are built as Newtonsoft JSON objects,
' serialized to text, wrapped in a single "text" content item and returned through
' MCPProtocolHandler.CreateSuccessResponse. Failures go through CreateErrorResponse instead. The
' alarm and trend handlers make two calls under one call ID, with a short pause between them.
Imports Newtonsoft.Json.Linq

''' <summary>
''' Every member is Shared and no field holds state, so each handler depends only on its arguments,
''' the session and the OAS modules it calls, and always returns a complete serialized JSON-RPC
''' response string.
''' </summary>
Friend Class MCPToolHandlers

    ' MCP-specific logging function
    Private Shared Sub McpLog(message As String)
        ' Writes to standard output with the local time-of-day to the millisecond, in the form
        ' "[HH:mm:ss.fff] message"; no date is included.
        Console.WriteLine($"[{DateTime.Now:HH:mm:ss.fff}] {message}")
    End Sub

    ' Handle read_tags tool
    Friend Shared Function HandleReadTags(requestId As Object, arguments As JToken, session As MCPAuthenticatedSession) As String
        ' Validates the argument, reads every requested tag in one batch call, and then builds one
        ' result object per requested name in request order.
        McpLog("[MCP-Tool] HandleReadTags: Starting...")
        ' The null-conditional index returns Nothing when arguments is Nothing, and TryCast
        ' returns Nothing when "tags" is not a JSON array, so a missing, non-array or empty "tags"
        ' all produce the -32602 invalid-params error.
        Dim tagsArray As JArray = TryCast(arguments?("tags"), JArray)
        If tagsArray Is Nothing OrElse tagsArray.Count = 0 Then
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32602, "Tags array is required")
        End If

        ' Convert to string array
        Dim tagNames(tagsArray.Count - 1) As String
        For i As Integer = 0 To tagsArray.Count - 1
            ' Value(Of String) converts each element to text, so numbers are accepted as names,
            ' while a JSON null element becomes Nothing in the batch.
            tagNames(i) = tagsArray(i).Value(Of String)()
        Next
        McpLog($"[MCP-Tool] HandleReadTags: Reading {tagNames.Length} tags: {String.Join(", ", tagNames)}")
        ' If() substitutes "NULL" so that .Length never runs on Nothing; a session without an
        ' encrypted password therefore logs a length of 4.
        McpLog($"[MCP-Tool] HandleReadTags: User={session.Username}, EncPwd length={(If(session.EncryptedPassword, "NULL")).Length}")

        ' Read tags using OASTags.SyncReadTags with alwaysCheckSource for correlated tags
        ' This ensures correlated tags show their current value
        Dim results As JArray = New JArray()
        Try
            McpLog("[MCP-Tool] HandleReadTags: Calling OASTags.SyncReadTags...")
            ' The returned arrays are read by position below, so entry i of each one is taken to
            ' belong to tagNames(i).
            Dim dataArray() As Object = OASTags.SyncReadTags(session.Username, session.EncryptedPassword, tagNames, True, False)
            McpLog($"[MCP-Tool] HandleReadTags: SyncReadTags returned, result is {If(dataArray Is Nothing, "NULL", "valid")}")

            If dataArray Is Nothing Then
                Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, "Failed to read tags")
            End If

            ' dataArray is an array: [1]=values, [2]=qualities, [3]=timestamps
            Dim values() As Object = TryCast(dataArray(1), Object())
            ' TryCast gives Nothing if an element has a different array type; in that case the
            ' quality check below fails and each tag is reported as "No data returned" instead of
            ' raising an exception.
            Dim qualities() As Integer = TryCast(dataArray(2), Integer())
            Dim timestamps() As DateTime = TryCast(dataArray(3), DateTime())

            ' Loops over the requested names rather than over the returned arrays, so every
            ' requested tag appears in the output even when the arrays are short.
            For i As Integer = 0 To tagNames.Length - 1
                Dim tagResult As JObject = New JObject()
                tagResult("name") = tagNames(i)

                ' The length check means a qualities array shorter than tagNames gives the
                ' remaining tags the "No data returned" branch instead of an index exception.
                If qualities IsNot Nothing AndAlso i < qualities.Length Then
                    ' SyncReadTags returns Integer qualities: 0 = Good
                    Dim isGood As Boolean = (qualities(i) = 0)
                    tagResult("quality") = isGood

                    ' A value is reported only for Good quality; any other quality code goes to
                    ' the branch that sets value to null and adds an error.
                    If isGood AndAlso values IsNot Nothing AndAlso i < values.Length Then
                        ' Include value and preserve data type for Good quality tags
                        If values(i) IsNot Nothing Then
                            ' Try to convert value to JToken, fallback to string if not possible
                            Try
                                ' FromObject keeps JSON-native types, so 42 stays a number and an
                                ' array becomes a JSON array; only values the serializer rejects
                                ' fall back to ToString().
                                tagResult("value") = JToken.FromObject(values(i))
                            Catch
                                ' Fallback to string representation if JToken conversion fails
                                tagResult("value") = values(i).ToString()
                            End Try

                            ' Get actual data type from the value
                            Dim valueType As String = values(i).GetType().Name
                            ' Maps the runtime type name to a coarse label. For example, an Int32
                            ' value gives "int", a Single gives "float", and an array of Double
                            ' has the name "Double[]", which is stored as "double[]". Any other
                            ' type is stored as its lowercased type name.
                            Select Case valueType
                                Case "Int16", "Int32", "Int64", "UInt16", "UInt32", "UInt64", "Byte", "SByte"
                                    tagResult("dataType") = "int"
                                Case "Single", "Double", "Decimal"
                                    tagResult("dataType") = "float"
                                Case "Boolean"
                                    tagResult("dataType") = "boolean"
                                Case "String"
                                    tagResult("dataType") = "string"
                                Case "DateTime"
                                    tagResult("dataType") = "datetime"
                                Case Else
                                    ' Handle arrays and other types
                                    If valueType.EndsWith("[]") Then
                                        tagResult("dataType") = valueType.ToLower()
                                    Else
                                        tagResult("dataType") = valueType.ToLower()
                                    End If
                            End Select
                        Else
                            ' Value is Nothing but quality is Good
                            tagResult("value") = JValue.CreateNull()
                            ' An empty string, not null, marks an unknown type, so clients always
                            ' find a string in dataType for Good-quality tags.
                            tagResult("dataType") = ""  ' Cannot determine type from null value
                        End If
                    Else
                        ' Bad quality or access denied - include error but don't set dataType
                        tagResult("value") = JValue.CreateNull()
                        ' When quality is Good but the values array is missing or too short, the
                        ' value is null and no error key is written; only a non-Good quality adds
                        ' the error text.
                        If Not isGood Then
                            tagResult("error") = "Bad quality or access denied"
                        End If
                    End If

                    ' Include timestamp if available
                    If timestamps IsNot Nothing AndAlso i < timestamps.Length Then
                        ' Ensure timestamp is UTC before converting to ISO 8601 with Z suffix
                        If timestamps(i).Kind <> DateTimeKind.Utc Then
                            ' ToUniversalTime treats both Local and Unspecified kinds as local
                            ' time before shifting, so the trailing "Z" follows a UTC conversion
                            ' for every non-UTC input.
                            tagResult("timestamp") = timestamps(i).ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
                        Else
                            tagResult("timestamp") = timestamps(i).ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
                        End If
                    End If
                Else
                    ' Reached when the qualities array is missing or has no entry for this index.
                    ' In that case only name, quality and error are written, with no value or
                    ' timestamp.
                    tagResult("quality") = False
                    tagResult("error") = "No data returned"
                End If

                results.Add(tagResult)
            Next
        Catch ex As Exception
            ' An exception anywhere in the batch or the per-tag loop discards all partial results
            ' and returns a single -32603 internal-error response.
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, "Read tags error: " & ex.Message)
        End Try

        ' Return result content
        Dim resultContent As JArray = New JArray()
        ' The tool result is the indented JSON text of the results array, carried as an MCP
        ' content item of type "text" rather than as structured JSON.
        resultContent.Add(New JObject() From {
            {"type", "text"},
            {"text", results.ToString()}
        })

        Dim result As JObject = New JObject()
        result("content") = resultContent

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

    ' Handle get_tag_properties tool
    Friend Shared Function HandleGetTagProperties(requestId As Object, arguments As JToken, session As MCPAuthenticatedSession) As String
        ' Unlike HandleReadTags, this handler makes separate property lookups for each tag. A
        ' failure is recorded on that tag's own object, so one bad tag never fails the whole
        ' request.
        Dim tagsArray As JArray = TryCast(arguments?("tags"), JArray)
        If tagsArray Is Nothing OrElse tagsArray.Count = 0 Then
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32602, "Tags array is required")
        End If

        ' The nullable read means a missing, null or absent arguments object all default to False,
        ' so alarm limits are fetched only when explicitly requested.
        Dim includeAlarmLimits As Boolean = If(arguments?.Value(Of Boolean?)("includeAlarmLimits"), False)

        Dim results As JArray = New JArray()

        ' Each element is read as a string; per-tag exceptions, including those from a null
        ' element, are caught inside the loop and stored as that tag's error.
        For Each tagToken In tagsArray
            Dim tagName As String = tagToken.Value(Of String)()
            Dim tagResult As JObject = New JObject()
            tagResult("name") = tagName

            Try
                ' Parse tag path to get tag name and reference group
                Dim fullTagPath As String = ""
                Dim tagNameOnly As String = tagName
                ' Splits on the last dot. For example, "Plant.Line1.Temp" gives group
                ' "Plant.Line1" and name "Temp". A name with no dot, or with its only dot at index
                ' 0 such as ".Temp", stays whole with an empty group.
                Dim lastDotIndex As Integer = tagName.LastIndexOf("."c)
                If lastDotIndex > 0 Then
                    fullTagPath = tagName.Substring(0, lastDotIndex)
                    tagNameOnly = tagName.Substring(lastDotIndex + 1)
                End If

                ' Check if tag exists
                Dim returnArray() As Object = OASTags.SecureGetAllTag_Parameter_Values(session.Username, session.EncryptedPassword, tagName, "", False, 2)

                ' Only element 0 equal to "Success" counts as found; any other outcome goes to the
                ' error branch, which reports element 1 when present.
                If returnArray IsNot Nothing AndAlso returnArray.Length >= 1 AndAlso returnArray(0).ToString() = "Success" Then
                    tagResult("path") = tagName

                    ' Get tag properties from value particle
                    Dim properties As JObject = New JObject()
                    ' Set as soon as the tag exists, even if every one of the following property
                    ' lookups fails; the successful lookups add their own keys.
                    properties("retrieved") = True

                    ' Get DataType from Value particle
                    Dim dataTypeResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, "Value", "DataType", tagNameOnly, fullTagPath, False)
                    If dataTypeResult IsNot Nothing AndAlso dataTypeResult.Length >= 2 AndAlso dataTypeResult(0).ToString() = "Success" Then
                        properties("dataType") = dataTypeResult(1)?.ToString()
                    End If

                    ' Get ParameterSource from Value particle
                    Dim paramSourceResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, "Value", "ParameterSource", tagNameOnly, fullTagPath, False)
                    If paramSourceResult IsNot Nothing AndAlso paramSourceResult.Length >= 2 AndAlso paramSourceResult(0).ToString() = "Success" Then
                        properties("parameterSource") = paramSourceResult(1)?.ToString()
                    End If

                    ' Get Units from Value particle (optional)
                    Dim unitsResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, "Value", "Units", tagNameOnly, fullTagPath, False)
                    If unitsResult IsNot Nothing AndAlso unitsResult.Length >= 2 AndAlso unitsResult(0).ToString() = "Success" Then
                        properties("units") = unitsResult(1)?.ToString()
                    End If

                    ' Get Description from Value particle (optional)
                    Dim descResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, "Value", "Desc", tagNameOnly, fullTagPath, False)
                    If descResult IsNot Nothing AndAlso descResult.Length >= 2 AndAlso descResult(0).ToString() = "Success" Then
                        properties("description") = descResult(1)?.ToString()
                    End If

                    ' The properties object is stored under "value", so the tag's "value" here
                    ' holds metadata and not a live reading.
                    tagResult("value") = properties

                    ' Get alarm limits if requested
                    If includeAlarmLimits Then
                        Dim limits As JObject = New JObject()

                        ' Check for High High alarm limit
                        Dim highHighResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, "HighHighAlarmLimit", "Value", tagNameOnly, fullTagPath, False)
                        If highHighResult IsNot Nothing AndAlso highHighResult.Length >= 2 AndAlso highHighResult(0).ToString() = "Success" Then
                            limits("highHigh") = GetAlarmLimitProperties(session, tagNameOnly, fullTagPath, "HighHighAlarmLimit", highHighResult(1))
                        End If

                        ' Check for High alarm limit
                        Dim highResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, "HighAlarmLimit", "Value", tagNameOnly, fullTagPath, False)
                        If highResult IsNot Nothing AndAlso highResult.Length >= 2 AndAlso highResult(0).ToString() = "Success" Then
                            limits("high") = GetAlarmLimitProperties(session, tagNameOnly, fullTagPath, "HighAlarmLimit", highResult(1))
                        End If

                        ' Check for Low alarm limit
                        Dim lowResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, "LowAlarmLimit", "Value", tagNameOnly, fullTagPath, False)
                        If lowResult IsNot Nothing AndAlso lowResult.Length >= 2 AndAlso lowResult(0).ToString() = "Success" Then
                            limits("low") = GetAlarmLimitProperties(session, tagNameOnly, fullTagPath, "LowAlarmLimit", lowResult(1))
                        End If

                        ' Check for Low Low alarm limit
                        Dim lowLowResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, "LowLowAlarmLimit", "Value", tagNameOnly, fullTagPath, False)
                        If lowLowResult IsNot Nothing AndAlso lowLowResult.Length >= 2 AndAlso lowLowResult(0).ToString() = "Success" Then
                            limits("lowLow") = GetAlarmLimitProperties(session, tagNameOnly, fullTagPath, "LowLowAlarmLimit", lowLowResult(1))
                        End If

                        ' An empty limits object is never emitted; tags with no readable alarm
                        ' levels simply lack the alarmLimits key.
                        If limits.Count > 0 Then
                            tagResult("alarmLimits") = limits
                        End If
                    End If
                Else
                    ' Uses the server's message from element 1 when the array has one; otherwise,
                    ' including a Nothing result, it uses a generic message.
                    tagResult("error") = If(returnArray IsNot Nothing AndAlso returnArray.Length >= 2, returnArray(1)?.ToString(), "Failed to get tag properties")
                End If
            Catch ex As Exception
                ' Stores the exception message on this tag and still adds the tag to the results,
                ' so processing continues with the next name.
                tagResult("error") = ex.Message
            End Try

            results.Add(tagResult)
        Next

        ' Return result content
        Dim resultContent As JArray = New JArray()
        resultContent.Add(New JObject() From {
            {"type", "text"},
            {"text", results.ToString()}
        })

        Dim result As JObject = New JObject()
        result("content") = resultContent

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

    ' Helper function to get alarm limit properties
    Private Shared Function GetAlarmLimitProperties(session As MCPAuthenticatedSession, tagName As String, refGroup As String, paramName As String, limitValue As Object) As JObject
        ' Builds an object whose four keys (limit, enabled, priority, text) are each added only
        ' when its source is available. The caller has already fetched the limit value, and the
        ' other three come from parameters of the same alarm particle.
        Dim result As JObject = New JObject()

        ' Add the limit value itself
        If limitValue IsNot Nothing Then
            ' FromObject keeps the limit's numeric type in the JSON. A Nothing limit leaves the
            ' key out instead of writing null.
            result("limit") = JToken.FromObject(limitValue)
        End If

        ' Get AlarmEnable
        Dim alarmEnableResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, paramName, "AlarmEnable", tagName, refGroup, False)
        If alarmEnableResult IsNot Nothing AndAlso alarmEnableResult.Length >= 2 AndAlso alarmEnableResult(0).ToString() = "Success" Then
            ' CBool and the CInt below throw if the returned value cannot be converted; the
            ' exception reaches the caller's per-tag Catch, which replaces the whole tag's result
            ' with an error.
            result("enabled") = CBool(alarmEnableResult(1))
        End If

        ' Get AlarmPriority
        Dim alarmPriorityResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, paramName, "AlarmPriority", tagName, refGroup, False)
        If alarmPriorityResult IsNot Nothing AndAlso alarmPriorityResult.Length >= 2 AndAlso alarmPriorityResult(0).ToString() = "Success" Then
            result("priority") = CInt(alarmPriorityResult(1))
        End If

        ' Get AlarmText
        Dim alarmTextResult() As Object = OASTags.SecureGetTag_Parameter_Value(session.Username, session.EncryptedPassword, paramName, "AlarmText", tagName, refGroup, False)
        If alarmTextResult IsNot Nothing AndAlso alarmTextResult.Length >= 2 AndAlso alarmTextResult(0).ToString() = "Success" Then
            result("text") = alarmTextResult(1)?.ToString()
        End If

        ' Can return an empty object when every lookup fails; the caller still stores it under the
        ' limit's key.
        Return result
    End Function

    ' Handle browse_tags tool
    Friend Shared Function HandleBrowseTags(requestId As Object, arguments As JToken, session As MCPAuthenticatedSession) As String
        ' A missing path, null arguments, or a JSON null all become "", which the OAS browse calls
        ' receive as the requested location.
        Dim path As String = arguments?.Value(Of String)("path")
        If path Is Nothing Then path = ""

        Dim result As JArray = New JArray()

        ' Get both child groups and tags in the specified path
        Try
            ' First get immediate child groups
            Dim groupNames() As String = OASTagGroups.SecureGetGroupNames(session.Username, session.EncryptedPassword, path, False, False)
            ' Groups are added before tags, so in items all groups come first, followed by all
            ' tags.
            If groupNames IsNot Nothing AndAlso groupNames.Length >= 1 AndAlso groupNames(0) = "Success" Then
                For i As Integer = 1 To groupNames.Length - 1
                    Dim groupItem As JObject = New JObject()
                    groupItem("name") = groupNames(i)
                    groupItem("type") = "group"
                    If String.IsNullOrEmpty(path) Then
                        groupItem("path") = groupNames(i)
                    Else
                        ' Builds the child's full dotted path. For example, path "Plant" and group
                        ' "Line1" give "Plant.Line1", while at the root the path is just "Line1".
                        groupItem("path") = path & "." & groupNames(i)
                    End If
                    result.Add(groupItem)
                Next
            ElseIf groupNames IsNot Nothing AndAlso groupNames.Length >= 2 AndAlso groupNames(0) = "Error" Then
                ' A group-listing error ends the request at once, and tags are not queried. A
                ' Nothing result or an unrecognised status falls through to the tag listing.
                Return MCPProtocolHandler.CreateErrorResponse(requestId, -32003, groupNames(1))
            End If

            ' Then get immediate child tags
            Dim tagNames() As String = OASTags.SecureGetTagNames(session.Username, session.EncryptedPassword, path, False, False, False)  ' Get direct child tags only
            If tagNames IsNot Nothing AndAlso tagNames.Length >= 1 AndAlso tagNames(0) = "Success" Then
                For i As Integer = 1 To tagNames.Length - 1
                    Dim tagItem As JObject = New JObject()
                    tagItem("name") = tagNames(i)
                    tagItem("type") = "tag"
                    If String.IsNullOrEmpty(path) Then
                        tagItem("path") = tagNames(i)
                    Else
                        tagItem("path") = path & "." & tagNames(i)
                    End If
                    result.Add(tagItem)
                Next
            ElseIf tagNames IsNot Nothing AndAlso tagNames.Length >= 2 AndAlso tagNames(0) = "Error" Then
                ' If both groups and tags failed, return error
                If result.Count = 0 Then
                    ' A tag-listing error is reported only when no groups were collected;
                    ' otherwise the groups already found are returned and the tag error is
                    ' dropped.
                    Return MCPProtocolHandler.CreateErrorResponse(requestId, -32003, tagNames(1))
                End If
            End If
        Catch ex As Exception
            ' Exceptions from either listing call produce a -32603 error, and any items already
            ' collected are discarded.
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, "Browse error: " & ex.Message)
        End Try

        ' Format response data
        Dim responseData As JObject = New JObject()
        ' Echoes the normalized path, so a request without a path reports "" for the root.
        responseData("path") = path
        responseData("items") = result

        Dim content As JArray = New JArray()
        content.Add(New JObject() From {
            {"type", "text"},
            {"text", responseData.ToString()}
        })

        Dim resultData As JObject = New JObject()
        resultData("content") = content

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, resultData)
    End Function

    ' Handle get_system_status tool
    Friend Shared Function HandleGetSystemStatus(requestId As Object, session As MCPAuthenticatedSession) As String
        ' Check permissions for system monitoring
        Dim sPermissionDenyMessage As String = ""
        ' Access is gated by the "GetTagNames" permission check; when it fails, the deny-message
        ' variable passed to the check is appended to the error text.
        If Not OASUsers.ValidUserID(session.Username, session.EncryptedPassword, "GetTagNames", sPermissionDenyMessage, False) Then
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32003, "Access denied: " & sPermissionDenyMessage)
        End If

        ' Get comprehensive system status information
        Dim statusInfo As JObject = New JObject()

        ' All reads share one Try, so an exception keeps the keys set before it, skips the rest,
        ' and adds an "error" key; the response is still a success.
        Try
            statusInfo("runtime") = OASRuntime.m_InRuntime
            statusInfo("licenseString") = OASLicense.GetLicenseString()
            statusInfo("systemErrorExists") = ModuleCommon.SystemErrorExists
            statusInfo("systemErrorHasOccurredAndNotRead") = ModuleCommon.SystemErrorHasOccurredAndNotRead
            statusInfo("mcpConnectedClients") = MCPServerHost.ConnectedClientCount
            statusInfo("tagCount") = OASTags.GetTagCount()
            ' Reports the current size of the in-memory alarm collection at the moment of the
            ' call.
            statusInfo("activeAlarmCount") = OASAlarms.colAlarms.Count
        Catch ex As Exception
            statusInfo("error") = ex.Message
        End Try

        ' Return result content
        Dim resultContent As JArray = New JArray()
        resultContent.Add(New JObject() From {
            {"type", "text"},
            {"text", statusInfo.ToString()}
        })

        Dim result As JObject = New JObject()
        result("content") = resultContent

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

    ' Handle get_alarms tool
    Friend Shared Function HandleGetAlarms(requestId As Object, arguments As JToken, session As MCPAuthenticatedSession) As String
        ' Parse arguments
        Dim groupFilter As String = arguments?.Value(Of String)("groupFilter")
        ' Defaults: priority range 0 to 10000, and both active and acknowledged alarms included
        ' when the flags are absent.
        Dim minPriority As Integer = If(arguments?.Value(Of Integer?)("minPriority"), 0)
        Dim maxPriority As Integer = If(arguments?.Value(Of Integer?)("maxPriority"), 10000)
        Dim includeActive As Boolean = If(arguments?.Value(Of Boolean?)("includeActive"), True)
        Dim includeAcked As Boolean = If(arguments?.Value(Of Boolean?)("includeAcked"), True)

        ' Collect group filter array
        Dim groupFilterArray() As String = Nothing
        ' A single filter string becomes a one-element array; an empty or missing filter passes
        ' Nothing, leaving group filtering to the callee's handling of Nothing.
        If Not String.IsNullOrEmpty(groupFilter) Then
            ReDim groupFilterArray(0)
            groupFilterArray(0) = groupFilter
        End If

        ' Parse alarmTypes array
        Dim alarmTypesArray As JArray = TryCast(arguments?("alarmTypes"), JArray)
        Dim alarmTypes() As String = Nothing
        ' alarmTypes stays Nothing when the argument is missing, not an array, or empty, so an
        ' empty array is treated the same as no argument.
        If alarmTypesArray IsNot Nothing AndAlso alarmTypesArray.Count > 0 Then
            ReDim alarmTypes(alarmTypesArray.Count - 1)
            For i As Integer = 0 To alarmTypesArray.Count - 1
                alarmTypes(i) = alarmTypesArray(i).Value(Of String)()
            Next
        End If

        ' Get alarm data
        Dim alarmsResult As JArray = New JArray()
        Try
            ' A fresh identifier per tool call; both GetWebAlarmData calls below pass it, so they
            ' share the same call ID.
            Dim sCallID As String = Guid.NewGuid.ToString
            ' The first call uses the "RefreshAllData" request on the "localhost" node with the
            ' filters above. Its status is read from element 3.
            Dim returnArray() As Object = OASWebComm.GetWebAlarmData(session.Username, session.EncryptedPassword,
                                                                      "RefreshAllData", sCallID, New String() {"localhost"},
                                                                      groupFilterArray,
                                                                      minPriority, maxPriority, alarmTypes,
                                                                      includeActive, includeAcked, True, True,
                                                                      DateTime.Now, DateTime.Now, False, True)

            ' A Nothing result, fewer than four elements, or any status other than "Success" at
            ' index 3 aborts with a -32603 error.
            If returnArray Is Nothing OrElse returnArray.Length < 4 OrElse returnArray(3)?.ToString() <> "Success" Then
                Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, "Failed to initialize alarm retrieval")
            End If

            ' Waits 200 ms, then issues the "NewData" request with the same call ID and identical
            ' filters.
            System.Threading.Thread.Sleep(200)
            returnArray = OASWebComm.GetWebAlarmData(session.Username, session.EncryptedPassword, "NewData", sCallID, New String() {"localhost"},
                                                     groupFilterArray,
                                                     minPriority, maxPriority, alarmTypes,
                                                     includeActive, includeAcked, True, True,
                                                     DateTime.Now, DateTime.Now, False, True)

            ' If the second result is Nothing or has fewer than four elements, no error is raised,
            ' and the tool returns an empty alarm array.
            If returnArray IsNot Nothing AndAlso returnArray.Length >= 4 Then
                If returnArray(3)?.ToString() = "Success" Then
                    ' Get the data to return
                    If returnArray(2) IsNot Nothing Then
                        ' Rows arrive as lists of strings; if element 2 has another type, TryCast
                        ' yields Nothing and the alarm list stays empty.
                        Dim alarmDataList As List(Of List(Of String)) = TryCast(returnArray(2), List(Of List(Of String)))
                        If alarmDataList IsNot Nothing Then
                            ' Column indices from OASWebComm.GetWebAlarmData
                            For Each row In alarmDataList
                                ' Rows with fewer than 19 columns are skipped silently. Of the
                                ' columns, only 1 to 7, 9, 10, 12, 15 and 16 are copied into the
                                ' output.
                                If row.Count >= 19 Then
                                    Dim alarmObj As JObject = New JObject()
                                    alarmObj("id") = row(1)                          ' Tag name
                                    alarmObj("type") = row(2)                        ' Alarm type
                                    alarmObj("group") = row(3)                       ' Reference groups
                                    Dim priorityValue As Double = 0
                                    ' A failed parse leaves priority at 0. CInt rounds to the
                                    ' nearest even integer, so "2.5" becomes 2 and "3.5" becomes
                                    ' 4.
                                    Double.TryParse(row(4), priorityValue)
                                    alarmObj("priority") = CInt(priorityValue)       ' Priority
                                    alarmObj("message") = row(5)                     ' Alarm text
                                    Dim activeValue As Boolean = False
                                    ' Boolean.TryParse accepts only "True" or "False" in any
                                    ' letter case, so a value such as "1" leaves the flag False.
                                    Boolean.TryParse(row(6), activeValue)
                                    alarmObj("active") = activeValue                 ' Active status
                                    Dim ackValue As Boolean = False
                                    Boolean.TryParse(row(7), ackValue)
                                    alarmObj("acknowledged") = ackValue              ' Acknowledged status
                                    alarmObj("value") = row(9)                       ' Value
                                    alarmObj("limit") = row(10)                      ' Limit
                                    ' Convert milliseconds to DateTime, then to ISO 8601
                                    If Not String.IsNullOrEmpty(row(12)) Then
                                        Dim alarmTimeMs As Double = 0
                                        If Double.TryParse(row(12), alarmTimeMs) Then
                                            ' Column 12 holds milliseconds counted from
                                            ' OASTime.dt1970. For example, "1500" gives dt1970
                                            ' plus 1.5 seconds; an unparsable or empty value
                                            ' leaves out alarmTime.
                                            Dim alarmDateTime As DateTime = OASTime.dt1970.AddMilliseconds(alarmTimeMs)
                                            alarmObj("alarmTime") = alarmDateTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
                                        End If
                                    End If
                                    alarmObj("ackedUser") = row(15)                  ' Acknowledging user
                                    alarmObj("units") = row(16)                      ' Units
                                    alarmsResult.Add(alarmObj)
                                End If
                            Next
                        End If
                    End If
                ElseIf returnArray(3)?.ToString() <> "Success" Then
                    ' When the second call's status is not "Success", that status string itself
                    ' becomes the error message.
                    Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, returnArray(3)?.ToString)
                End If
            End If
        Catch ex As Exception
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, "Get alarms error: " & ex.Message)
        End Try

        ' Return result content
        Dim resultContent As JArray = New JArray()
        resultContent.Add(New JObject() From {
            {"type", "text"},
            {"text", alarmsResult.ToString()}
        })

        Dim result As JObject = New JObject()
        result("content") = resultContent

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

    ' Handle get_trend_data tool
    Friend Shared Function HandleGetTrendData(requestId As Object, arguments As JToken, session As MCPAuthenticatedSession) As String
        ' Builds one GetWebTrendData request from the arguments, waits, then fetches the data. It
        ' reshapes the result into parallel per-tag arrays of values and, optionally,
        ' ISO-formatted times.
        Dim tagsArray As JArray = TryCast(arguments?("tags"), JArray)
        If tagsArray Is Nothing OrElse tagsArray.Count = 0 Then
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32602, "Tags array is required")
        End If

        ' Convert to string array
        Dim tags(tagsArray.Count - 1) As String
        For i As Integer = 0 To tagsArray.Count - 1
            tags(i) = tagsArray(i).Value(Of String)()
        Next

        ' Parse historyTags array
        Dim histTagsArray As JArray = TryCast(arguments?("historyTags"), JArray)
        Dim historyTags() As String = Nothing
        If histTagsArray IsNot Nothing AndAlso histTagsArray.Count > 0 Then
            ReDim historyTags(histTagsArray.Count - 1)
            For i As Integer = 0 To histTagsArray.Count - 1
                historyTags(i) = histTagsArray(i).Value(Of String)()
            Next
        End If

        ' Defaults: a 1-second sample rate, a 60-second window, live mode, times included, and the
        ' "avg" aggregate.
        Dim sampleRate As Double = If(arguments?.Value(Of Double?)("sampleRate"), 1.0)
        Dim timeFrame As Double = If(arguments?.Value(Of Double?)("timeFrame"), 60.0)  ' seconds
        Dim history As Boolean = If(arguments?.Value(Of Boolean?)("history"), False)
        Dim includeTimes As Boolean = If(arguments?.Value(Of Boolean?)("includeTimes"), True)
        Dim aggregate As String = If(arguments?.Value(Of String)("aggregate"), "avg")

        ' Calculate time range
        Dim startTime As DateTime = DateTime.Now.AddSeconds(-timeFrame)
        Dim endTime As DateTime = DateTime.Now

        ' If history is requested, use startTime/endTime from arguments
        If history Then
            Dim startTimeStr As String = arguments?.Value(Of String)("startTime")
            Dim endTimeStr As String = arguments?.Value(Of String)("endTime")

            If Not String.IsNullOrEmpty(startTimeStr) Then
                ' Explicit times apply only when history is True. DateTime.TryParse sets the
                ' result to DateTime.MinValue on failure, so an unparsable startTime or endTime
                ' becomes MinValue instead of keeping the default.
                DateTime.TryParse(startTimeStr, startTime)
            End If
            If Not String.IsNullOrEmpty(endTimeStr) Then
                DateTime.TryParse(endTimeStr, endTime)
            End If
        End If

        ' Create aggregate array for each tag
        Dim aggregateArray(tags.Length - 1) As String
        ' The one aggregate name is repeated for every tag. For example, three tags with the
        ' default give {"avg","avg","avg"}.
        For i As Integer = 0 To tags.Length - 1
            aggregateArray(i) = aggregate
        Next

        Dim trendResult As JObject = New JObject()
        Try
            Dim sCallID As String = Guid.NewGuid.ToString
            ' The initial request type depends on the mode: "HistoryRequest" for history and
            ' "RefreshAllData" for live data.
            Dim sRequest As String = If(history, "HistoryRequest", "RefreshAllData")
            ' GetWebTrendData handles both history and live data cases
            Dim returnResult As Object = OASWebComm.GetWebTrendData(session.Username, session.EncryptedPassword, sRequest, sCallID, sampleRate,
                                                                    timeFrame, tags, historyTags,
                                                                    startTime, endTime, True, aggregateArray, False, False, False)

            If returnResult Is Nothing Then
                Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, "Failed to initialize trend retrieval")
            End If

            ' Check for errors in initial response
            If TypeOf returnResult Is Object() Then
                Dim returnArray() As Object = CType(returnResult, Object())
                If returnArray.Length >= 6 Then
                    Dim initStatus As String = returnArray(5)?.ToString()
                    If initStatus <> "Success" Then
                        Dim errMsg As String = If(initStatus, "Unknown error")
                        If errMsg <> "Success" Then
                            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, errMsg)
                        End If
                    End If
                End If
            End If

            ' Pauses 300 ms before the data call, which reuses sCallID and every parameter of the
            ' first call.
            System.Threading.Thread.Sleep(300)


            ' Get the actual data - use HistoryData for history=true, NewData for history=false
            Dim sDataType As String = If(history, "HistoryData", "NewData")
            returnResult = OASWebComm.GetWebTrendData(session.Username, session.EncryptedPassword, sDataType, sCallID, sampleRate,
                                                      timeFrame, tags, historyTags,
                                                      startTime, endTime, True, aggregateArray, False, False, False)

            ' If the second result is Nothing, not an Object(), or shorter than six elements, no
            ' error is raised and the tool returns an empty "{}" object.
            If returnResult IsNot Nothing AndAlso TypeOf returnResult Is Object() Then
                Dim dataArray() As Object = CType(returnResult, Object())
                McpLog($"[MCP-Tool] TrendData: dataArray.Length={dataArray.Length}")
                If dataArray.Length >= 6 Then
                    Dim status As String = If(dataArray(5)?.ToString(), "")
                    McpLog($"[MCP-Tool] TrendData: status={status}")
                    ' "History data not yet available." is accepted like "Success", producing the
                    ' normal structure, possibly with empty data. An empty status returns "{}"
                    ' without an error.
                    If status = "Success" OrElse status = "History data not yet available." Then
                        ' Add time range info from OASWebComm response
                        ' firstTime/lastTime are in milliseconds
                        ' We need to use OASTime.dt1970 to convert to DateTime, then to ISO 8601
                        If dataArray(1) IsNot Nothing Then
                            ' Element 1 is the first sample time in milliseconds from dt1970;
                            ' firstTime is written only when it is positive.
                            Dim firstTimeMs As Double = CDbl(dataArray(1))
                            McpLog($"[MCP-Tool] TrendData: firstTimeMs={firstTimeMs}")
                            If firstTimeMs > 0 Then
                                Dim firstTime As DateTime = OASTime.dt1970.AddMilliseconds(firstTimeMs)
                                trendResult("firstTime") = firstTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
                            End If
                        End If
                        ' Declared outside the If so that the live-data timestamp calculation
                        ' below can use it; it stays 0 when element 2 is missing, which turns that
                        ' calculation off.
                        Dim lastTimeMs As Double = 0
                        If dataArray(2) IsNot Nothing Then
                            lastTimeMs = CDbl(dataArray(2))
                            McpLog($"[MCP-Tool] TrendData: lastTimeMs={lastTimeMs}")
                            If lastTimeMs > 0 Then
                                Dim lastTime As DateTime = OASTime.dt1970.AddMilliseconds(lastTimeMs)
                                trendResult("lastTime") = lastTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
                            End If
                        End If

                        ' Format data as time-series arrays matching the tags array
                        Dim dataArrayResult As JArray = New JArray()
                        Dim timesArrayResult As JArray = Nothing
                        If includeTimes Then
                            timesArrayResult = New JArray()
                        End If

                        ' dataArray(4) contains valuesList (List(Of List(Of String)))
                        ' dataArray(6) contains timesList (List(Of List(Of Double)))
                        If dataArray(4) IsNot Nothing Then
                            ' If element 4 is not a List(Of List(Of String)), valuesList is
                            ' Nothing and the data array stays empty while tags still lists every
                            ' request.
                            Dim valuesList As List(Of List(Of String)) = TryCast(dataArray(4), List(Of List(Of String)))
                            Dim timesList As List(Of List(Of Double)) = Nothing
                            If includeTimes AndAlso dataArray.Length > 6 AndAlso dataArray(6) IsNot Nothing Then
                                timesList = TryCast(dataArray(6), List(Of List(Of Double)))
                                McpLog($"[MCP-Tool] TrendData: timesList count={If(timesList Is Nothing, "NULL", timesList.Count.ToString())}")
                            Else
                                McpLog($"[MCP-Tool] TrendData: timesList NOT available (includeTimes={includeTimes}, arrayLen={dataArray.Length}, idx6 isNull={dataArray.Length <= 6 OrElse dataArray(6) Is Nothing})")
                            End If

                            If valuesList IsNot Nothing Then
                                McpLog($"[MCP-Tool] TrendData: valuesList count={valuesList.Count}")
                                ' Iterate through requested tags in order
                                For tIdx As Integer = 0 To Math.Min(valuesList.Count, tags.Length) - 1
                                    Dim tagValues As JArray = New JArray()
                                    Dim tagTimes As JArray = Nothing
                                    If includeTimes Then
                                        tagTimes = New JArray()
                                    End If

                                    Dim tagValueList As List(Of String) = valuesList(tIdx)
                                    If tagValueList IsNot Nothing Then
                                        McpLog($"[MCP-Tool] TrendData: tag[{tIdx}] has {tagValueList.Count} values")
                                        For vIdx As Integer = 0 To tagValueList.Count - 1
                                            ' Convert string to number if possible
                                            Dim val As Double = 0
                                            ' Numeric strings become JSON numbers; anything else,
                                            ' such as a status word, is kept as its original
                                            ' string in the same position.
                                            If Double.TryParse(tagValueList(vIdx), val) Then
                                                tagValues.Add(val)
                                            Else
                                                tagValues.Add(tagValueList(vIdx))
                                            End If

                                            ' Get time for this value if available
                                            ' timesList structure: List(Of List(Of Double)) for each tag, each element is a time in milliseconds
                                            If includeTimes AndAlso timesList IsNot Nothing AndAlso tIdx < timesList.Count Then
                                                Dim tagTimeList As List(Of Double) = timesList(tIdx)
                                                If tagTimeList IsNot Nothing AndAlso vIdx < tagTimeList.Count Then
                                                    Dim timeMs As Double = tagTimeList(vIdx)
                                                    ' For live data (history=false), convert to absolute time by
                                                    ' subtracting the age of this sample from dataArray(2) (LastUpdateTime in ms)
                                                    ' Samples are in index order: [0]=oldest, [count-1]=newest
                                                    ' the absolute time = LastUpdateTime - (newest_index - current_index) * interval
                                                    ' where interval = sampleRate * 1000 ms
                                                    If Not history AndAlso lastTimeMs > 0 Then
                                                        ' Example: with 5 samples, sampleRate 2.0 and
                                                        ' lastTimeMs L, index 0 gets L - (5 - 1 - 0) * 2 *
                                                        ' 1000 = L - 8000 and index 4 gets L. The value read
                                                        ' from timesList is replaced here, but a timesList
                                                        ' entry must still exist for the time to be added.
                                                        timeMs = lastTimeMs - (tagValueList.Count - 1 - vIdx) * sampleRate * 1000.0
                                                    End If
                                                    If vIdx = 0 Then
                                                        McpLog($"[MCP-Tool] TrendData: tag[{tIdx}] first timeMs={timeMs}")
                                                    End If
                                                    ' Every time is converted from dt1970 milliseconds
                                                    ' to the same "yyyy-MM-ddTHH:mm:ss.fffZ" text format
                                                    ' used elsewhere in this class.
                                                    tagTimes.Add(OASTime.dt1970.AddMilliseconds(timeMs).ToString("yyyy-MM-ddTHH:mm:ss.fffZ"))
                                                End If
                                            End If
                                        Next
                                    End If
                                    dataArrayResult.Add(tagValues)
                                    If includeTimes AndAlso tagTimes IsNot Nothing Then
                                        ' A tag's times list is added even when it is empty, so in
                                        ' the output, times stays index-aligned with data.
                                        timesArrayResult.Add(tagTimes)
                                    End If
                                Next
                            End If
                        End If

                        ' Build the result with time-series data
                        trendResult("tags") = JArray.FromObject(tags)
                        trendResult("data") = dataArrayResult
                        If includeTimes AndAlso timesArrayResult IsNot Nothing Then
                            trendResult("times") = timesArrayResult
                        End If
                        ' Echoes the effective sampleRate, timeFrame and history mode, defaults
                        ' included, so clients can interpret the sample spacing.
                        trendResult("sampleRate") = sampleRate
                        trendResult("timeFrame") = timeFrame
                        trendResult("history") = history
                    ElseIf status <> "" Then
                        ' Actual error occurred
                        Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, status)
                    End If
                End If
            End If
        Catch ex As Exception
            ' An exception, including a failed CDbl on the time elements, discards any partial
            ' result and returns a -32603 error.
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32603, "Get trend data error: " & ex.Message)
        End Try

        ' Return result content
        Dim resultContent As JArray = New JArray()
        ' As in the other handlers, the structured result is sent as indented JSON text inside a
        ' single "text" content item.
        resultContent.Add(New JObject() From {
            {"type", "text"},
            {"text", trendResult.ToString()}
        })

        Dim result As JObject = New JObject()
        result("content") = resultContent

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

    ' Helper function to convert JToken to appropriate object
    Private Shared Function ConvertJTokenToValue(token As JToken) As Object
        ' Converts a JSON primitive into a CLR value: integers to Long, floats to Double, and
        ' strings, booleans and null directly. Objects, arrays, dates and other token types come
        ' back as their JSON text. token must not be Nothing, since .Type is read first.
        Select Case token.Type
            Case JTokenType.Integer
                Return token.Value(Of Long)()
            Case JTokenType.Float
                Return token.Value(Of Double)()
            Case JTokenType.String
                Return token.Value(Of String)()
            Case JTokenType.Boolean
                Return token.Value(Of Boolean)()
            Case JTokenType.Null
                Return Nothing
            Case Else
                Return token.ToString()
        End Select
    End Function

End Class
