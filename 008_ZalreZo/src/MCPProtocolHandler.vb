' Builds the JSON-RPC 2.0 response strings for the MCP methods: initialize, tools/list,
' tools/call, resources list and read, prompts list and get, and ping. Most handlers assemble a
' JObject and pass it to CreateSuccessResponse or CreateErrorResponse, and both of those use
' GetIdToken to echo the caller's id. tools/call returns the string produced by MCPToolHandlers
' unchanged, and resource reads and prompt gets are handed on to MCPResourceHandlers and
' MCPPromptHandlers. Handlers that get a session stamp its LastActivity so the session's timeout
' tracking sees the request. Tool visibility in tools/list and permission in tools/call both
' depend on "MCPAccess" plus one security option per tool, so the two methods must name the same
' options.
Imports Newtonsoft.Json.Linq

Friend Class MCPProtocolHandler

    ''' <summary>
    ''' Reported to the client as-is; HandleInitialize never reads the version the client sends in
    ''' params, so no negotiation takes place.
    ''' </summary>
    Private Const MCP_PROTOCOL_VERSION = "2024-11-05"
    Private Const SERVER_NAME = "OASEngine-MCP"
    Private Const SERVER_VERSION = "1.0.0"

    ''' <summary>
    ''' Needs no session and ignores params, so a client can initialize before it authenticates. The
    ''' request id is only echoed back.
    ''' </summary>
    Friend Shared Function HandleInitialize(requestId As Object, params As JToken) As String

        Dim result As New JObject
        result("protocolVersion") = MCP_PROTOCOL_VERSION
        result("serverInfo") = New JObject From {
            {"name", SERVER_NAME},
            {"version", SERVER_VERSION}
        }
        ' Advertises listChanged for tools, resources and prompts, and subscribe false for
        ' resources. The handlers shown here never send change notifications themselves.
        result("capabilities") = New JObject From {
            {"tools", New JObject From {{"listChanged", True}}},
            {"resources", New JObject From {{"subscribe", False}, {"listChanged", True}}},
            {"prompts", New JObject From {{"listChanged", True}}}
        }

        Return CreateSuccessResponse(requestId, result)

    End Function

    ''' <summary>
    ''' Returns only the tools the session's security group allows. With no session or no MCPAccess,
    ''' the reply is a success carrying an empty "tools" array rather than an error, so
    ''' unauthenticated clients see no tools instead of a rejection.
    ''' </summary>
    Friend Shared Function HandleToolsList(requestId As Object, session As MCPAuthenticatedSession) As String

        ' Update last activity time for session timeout tracking
        If session IsNot Nothing Then
            session.LastActivity = DateTime.UtcNow
        End If

        ' The same array is used by the early empty reply and by the filtered reply, so both give
        ' the same shape: {"tools": [...]}.
        Dim tools As New JArray

        ' If no session, return empty tools list
        If session Is Nothing OrElse Not session.CheckSecurityOption("MCPAccess") Then
            Dim emptyResult As New JObject
            emptyResult("tools") = tools
            Return CreateSuccessResponse(requestId, emptyResult)
        End If

        ' Filter tools based on security options
        If session.CheckSecurityOption("MCPReadTags") Then
            ' The description and schema text is sent verbatim to the client and is its only guide
            ' to path form. read_tags asks for paths ending in '.Value', while get_tag_properties
            ' asks for paths without it.
            tools.Add(New JObject From {
                {"name", "read_tags"},
                {"description", "Read runtime values from OAS tags. IMPORTANT: Tag paths MUST end with '.Value' to read the current value. For example, to read a tag named 'Sine', use 'Sine.Value'. To read 'Pump.Speed', use 'Pump.Speed.Value'. Common tag properties: .Value (current value), .Quality (data quality), .TimeStamp (last update time). Returns value, quality, and timestamp for each tag."},
                {"inputSchema", New JObject From {
                    {"type", "object"},
                    {"properties", New JObject From {
                        {"tags", New JObject From {
                            {"type", "array"},
                            {"items", New JObject From {{"type", "string"}}},
                            {"description", "Array of full tag paths ending with .Value (e.g., ['Sine.Value', 'Ramp.Value', 'Pump.Speed.Value']). ALWAYS append '.Value' to the tag name to read its current value."}
                        }},
                        {"properties", New JObject From {
                            {"type", "array"},
                            {"items", New JObject From {{"type", "string"}}},
                            {"description", "Optional: Additional properties to include. Default: ['value', 'quality', 'timestamp']. Available: value, quality, timestamp, dataType, units, description, opcQuality"}
                        }}
                    }},
                    {"required", New JArray From {"tags"}}
                }}
            })
        End If

        ' Expects bare tag paths such as 'Pump.Speed', the opposite of read_tags.
        ' includeAlarmLimits is optional, and its stated default of false is left to the handler.
        If session.CheckSecurityOption("MCPGetTagProperties") Then
            tools.Add(New JObject From {
                {"name", "get_tag_properties"},
                {"description", "Get detailed configuration properties for tags including data source settings. Use read_tags with '.Value' suffix for runtime value monitoring. This tool returns tag configuration, not live values."},
                {"inputSchema", New JObject From {
                    {"type", "object"},
                    {"properties", New JObject From {
                        {"tags", New JObject From {
                            {"type", "array"},
                            {"items", New JObject From {{"type", "string"}}},
                            {"description", "Array of tag paths (e.g., ['Sine', 'Pump.Speed']). Do NOT include '.Value' for this tool."}
                        }},
                        {"includeAlarmLimits", New JObject From {
                            {"type", "boolean"},
                            {"description", "Include alarm limit configuration (default: false)"}
                        }}
                    }},
                    {"required", New JArray From {"tags"}}
                }}
            })
        End If

        ' Has no "required" list, so an empty arguments object is valid under this schema and
        ' means browsing the root.
        If session.CheckSecurityOption("MCPBrowseTags") Then
            tools.Add(New JObject From {
                {"name", "browse_tags"},
                {"description", "Browse available tags in the OAS system. Use this to discover tag names, then use read_tags with '.Value' suffix to read their values. For example, if browse returns 'Sine', use 'Sine.Value' with read_tags."},
                {"inputSchema", New JObject From {
                    {"type", "object"},
                    {"properties", New JObject From {
                        {"path", New JObject From {
                            {"type", "string"},
                            {"description", "Tag path to browse (empty string or omit for root level)"}
                        }}
                    }}
                }}
            })
        End If

        ' Declares an empty properties object. HandleToolsCall passes no arguments to this tool's
        ' handler at all.
        If session.CheckSecurityOption("MCPGetSystemStatus") Then
            tools.Add(New JObject From {
                {"name", "get_system_status"},
                {"description", "Get the current OAS system status"},
                {"inputSchema", New JObject From {
                    {"type", "object"},
                    {"properties", New JObject}
                }}
            })
        End If

        ' Every filter is optional. The defaults stated in the descriptions (priority 0 to 10000,
        ' active and acked both included) are not applied here.
        If session.CheckSecurityOption("MCPGetAlarms") Then
            tools.Add(New JObject From {
                {"name", "get_alarms"},
                {"description", "Get current active alarms with optional filtering"},
                {"inputSchema", New JObject From {
                    {"type", "object"},
                    {"properties", New JObject From {
                        {"groupFilter", New JObject From {
                            {"type", "string"},
                            {"description", "Filter alarms by group name prefix"}
                        }},
                        {"alarmTypes", New JObject From {
                            {"type", "array"},
                            {"items", New JObject From {{"type", "string"}}},
                            {"description", "Filter by alarm types (e.g., 'High', 'Low', 'Digital', 'High High', 'Low Low', 'ROC')"}
                        }},
                        {"minPriority", New JObject From {
                            {"type", "integer"},
                            {"description", "Minimum alarm priority (default 0)"}
                        }},
                        {"maxPriority", New JObject From {
                            {"type", "integer"},
                            {"description", "Maximum alarm priority (default 10000)"}
                        }},
                        {"includeActive", New JObject From {
                            {"type", "boolean"},
                            {"description", "Include active alarms (default true)"}
                        }},
                        {"includeAcked", New JObject From {
                            {"type", "boolean"},
                            {"description", "Include acknowledged alarms (default true)"}
                        }}
                    }}
                }}
            })
        End If

        ' tags, sampleRate and timeFrame are required. startTime and endTime are needed only when
        ' history is true, and that rule lives only in the description text, so the schema does
        ' not enforce it. As a worked case, sampleRate 0.5 with timeFrame 60 describes about 120
        ' samples per tag.
        If session.CheckSecurityOption("MCPGetTrendData") Then
            tools.Add(New JObject From {
                {"name", "get_trend_data"},
                {"description", "Get time-series trend data for plotting. Tag paths MUST end with '.Value' (e.g., 'Sine.Value'). Returns 'data' array of values and 'times' array of timestamps. Each data[i] value has corresponding times[i] timestamp. For historical data, set history=true and provide startTime and endTime."},
                {"inputSchema", New JObject From {
                    {"type", "object"},
                    {"properties", New JObject From {
                        {"tags", New JObject From {
                            {"type", "array"},
                            {"items", New JObject From {{"type", "string"}}},
                            {"description", "Tag paths ending with .Value (e.g., ['Sine.Value', 'Ramp.Value'])"}
                        }},
                        {"sampleRate", New JObject From {
                            {"type", "number"},
                            {"description", "Sample interval in seconds (e.g., 1 = one sample per second, 0.5 = two samples per second)"}
                        }},
                        {"timeFrame", New JObject From {
                            {"type", "number"},
                            {"description", "Total duration in seconds to retrieve (e.g., 60 = one minute of data, 3600 = one hour)"}
                        }},
                        {"history", New JObject From {
                            {"type", "boolean"},
                            {"description", "Optional: Set true for historical data, false for real-time (default false). When true, startTime and endTime are required."}
                        }},
                        {"startTime", New JObject From {
                            {"type", "string"},
                            {"description", "Required when history=true: Start time in ISO 8601 format (e.g., '2024-01-15T10:00:00Z')"}
                        }},
                        {"endTime", New JObject From {
                            {"type", "string"},
                            {"description", "Required when history=true: End time in ISO 8601 format (e.g., '2024-01-15T11:00:00Z')"}
                        }}
                    }},
                    {"required", New JArray From {"tags", "sampleRate", "timeFrame"}}
                }}
            })
        End If

        Dim result As New JObject
        result("tools") = tools
        Return CreateSuccessResponse(requestId, result)

    End Function

    ''' <summary>
    ''' Checks run in a fixed order: session present (-32002), MCPAccess (-32003), tool name present
    ''' (-32602), per-tool option (-32003), unknown tool (-32602). Any exception thrown by a tool
    ''' handler becomes -32603.
    ''' </summary>
    Friend Shared Function HandleToolsCall(requestId As Object, params As JToken, session As MCPAuthenticatedSession) As String

        ' Check if session is authenticated (do this first, before accessing properties)
        If session Is Nothing Then
            If OASLogs.m_LogTransactionsMCP Then
                ' This log line and the one below it are written only when MCP transaction logging
                ' is on.
                OASLogs.LogTransaction($"MCP tools/call: REJECTED - No session (authentication required)")
            End If
            Return CreateErrorResponse(requestId, -32002, "Authentication required. Send 'authenticate' method with valid API key (oasmcp_xxxxx) first.")
        End If

        ' Check base MCPAccess security option
        If Not session.CheckSecurityOption("MCPAccess") Then
            If OASLogs.m_LogTransactionsMCP Then
                OASLogs.LogTransaction($"MCP tools/call: REJECTED - User '{session.Username}' does not have MCPAccess permission")
            End If
            Return CreateErrorResponse(requestId, -32003, "Access denied: MCP access is not permitted for this security group.")
        End If

        If OASLogs.m_LogTransactionsMCP Then
            ' Only the length of EncryptedPassword is logged. When it is Nothing, the If operator
            ' substitutes "NULL", so the logged length is 4.
            OASLogs.LogTransaction($"MCP tools/call: User: {session.Username}, EncryptedPassword length: {If(session.EncryptedPassword, "NULL").Length}")
        End If

        ' Update last activity time for session timeout tracking
        session.LastActivity = DateTime.UtcNow

        ' The null-conditional operators make a missing params give a Nothing toolName, which is
        ' rejected just below. A missing "arguments" is passed to the handlers as Nothing.
        Dim toolName As String = params?.Value(Of String)("name")
        Dim arguments As JToken = params?("arguments")

        If String.IsNullOrEmpty(toolName) Then
            Return CreateErrorResponse(requestId, -32602, "Tool name is required")
        End If

        ' Dispatch to appropriate tool handler with security option check
        If OASLogs.m_LogTransactionsMCP Then
            OASLogs.LogTransaction($"MCP tools/call: Executing tool '{toolName}'...")
        End If

        Try
            Dim result As String = Nothing
            ' Each tool repeats its own permission check because a client can call any tool by
            ' name, even one that tools/list hid from it.
            Select Case toolName
                Case "read_tags"
                    If Not session.CheckSecurityOption("MCPReadTags") Then
                        Return CreateErrorResponse(requestId, -32003, "Access denied: read_tags tool is not permitted for this security group.")
                    End If
                    result = MCPToolHandlers.HandleReadTags(requestId, arguments, session)
                Case "get_tag_properties"
                    If Not session.CheckSecurityOption("MCPGetTagProperties") Then
                        Return CreateErrorResponse(requestId, -32003, "Access denied: get_tag_properties tool is not permitted for this security group.")
                    End If
                    result = MCPToolHandlers.HandleGetTagProperties(requestId, arguments, session)
                Case "browse_tags"
                    If Not session.CheckSecurityOption("MCPBrowseTags") Then
                        Return CreateErrorResponse(requestId, -32003, "Access denied: browse_tags tool is not permitted for this security group.")
                    End If
                    result = MCPToolHandlers.HandleBrowseTags(requestId, arguments, session)
                Case "get_system_status"
                    If Not session.CheckSecurityOption("MCPGetSystemStatus") Then
                        Return CreateErrorResponse(requestId, -32003, "Access denied: get_system_status tool is not permitted for this security group.")
                    End If
                    ' The only tool whose handler receives no arguments token.
                    result = MCPToolHandlers.HandleGetSystemStatus(requestId, session)
                Case "get_alarms"
                    If Not session.CheckSecurityOption("MCPGetAlarms") Then
                        Return CreateErrorResponse(requestId, -32003, "Access denied: get_alarms tool is not permitted for this security group.")
                    End If
                    result = MCPToolHandlers.HandleGetAlarms(requestId, arguments, session)
                Case "get_trend_data"
                    If Not session.CheckSecurityOption("MCPGetTrendData") Then
                        Return CreateErrorResponse(requestId, -32003, "Access denied: get_trend_data tool is not permitted for this security group.")
                    End If
                    result = MCPToolHandlers.HandleGetTrendData(requestId, arguments, session)
                ' Returns from inside the Try, so unknown names skip the completion log below.
                Case Else
                    Return CreateErrorResponse(requestId, -32602, "Unknown tool: " & toolName)
            End Select

            ' The handler's string is logged by length ("NULL" gives 4 when it is Nothing) and
            ' then returned unchanged, without being wrapped again.
            If OASLogs.m_LogTransactionsMCP Then
                OASLogs.LogTransaction($"MCP tools/call: Tool '{toolName}' completed, response length: {If(result, "NULL").Length}")
            End If

            Return result

        Catch ex As Exception
            If OASLogs.m_LogTransactionsMCP OrElse OASLogs.m_LogErrors Then
                OASLogs.LogError($"MCP tools/call: Tool '{toolName}' EXCEPTION: {ex.Message}")
            End If
            Return CreateErrorResponse(requestId, -32603, "Tool execution error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Always lists the same two resources whether or not a session exists. Unlike tools/list, it
    ''' does no security-option filtering; the session is used only to refresh activity.
    ''' </summary>
    Friend Shared Function HandleResourcesList(requestId As Object, session As MCPAuthenticatedSession) As String

        ' Update last activity time for session timeout tracking
        If session IsNot Nothing Then
            session.LastActivity = DateTime.UtcNow
        End If

        ' These URIs are what clients will send back to resources/read, where MCPResourceHandlers
        ' resolves them.
        Dim resources As New JArray
        resources.Add(New JObject From {
            {"uri", "oas://tags/config"},
            {"name", "Tag Configuration"},
            {"description", "Current tag configuration"},
            {"mimeType", "application/json"}
        })
        resources.Add(New JObject From {
            {"uri", "oas://system/logs"},
            {"name", "System Logs"},
            {"description", "Recent system error logs"},
            {"mimeType", "application/json"}
        })

        Dim result As New JObject
        result("resources") = resources
        Return CreateSuccessResponse(requestId, result)

    End Function

    ''' <summary>
    ''' Requires a session but checks no security option here; the URI string goes straight to
    ''' MCPResourceHandlers.HandleResourceRead.
    ''' </summary>
    Friend Shared Function HandleResourcesRead(requestId As Object, params As JToken, session As MCPAuthenticatedSession) As String

        ' Check if session is authenticated
        If session Is Nothing Then
            ' This message tells the client to send a Bearer token, while tools/call tells it to
            ' use the 'authenticate' method.
            Return CreateErrorResponse(requestId, -32002, "Authentication required. Provide Bearer token in Authorization header.")
        End If

        ' Update last activity time for session timeout tracking
        session.LastActivity = DateTime.UtcNow

        ' A missing params or a missing "uri" both give Nothing and end in -32602.
        Dim uri As String = params?.Value(Of String)("uri")

        If String.IsNullOrEmpty(uri) Then
            Return CreateErrorResponse(requestId, -32602, "Resource URI is required")
        End If

        ' Dispatch to appropriate resource handler
        Try
            Return MCPResourceHandlers.HandleResourceRead(requestId, uri, session)
        Catch ex As Exception
            Return CreateErrorResponse(requestId, -32603, "Resource read error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Returns a fixed catalog of two prompts. analyze_tag_values has one optional argument,
    ''' tagPattern, and troubleshoot_alarms has none.
    ''' </summary>
    Friend Shared Function HandlePromptsList(requestId As Object, session As MCPAuthenticatedSession) As String

        ' Update last activity time for session timeout tracking
        If session IsNot Nothing Then
            session.LastActivity = DateTime.UtcNow
        End If

        Dim prompts As New JArray
        prompts.Add(New JObject From {
            {"name", "analyze_tag_values"},
            {"description", "Analyze tag values and provide insights"},
            {"arguments", New JArray From {
                New JObject From {
                    {"name", "tagPattern"},
                    {"description", "Pattern to match tag names"},
                    {"required", False}
                }
            }}
        })
        prompts.Add(New JObject From {
            {"name", "troubleshoot_alarms"},
            {"description", "Analyze current alarms and suggest resolutions"},
            {"arguments", New JArray}
        })

        Dim result As New JObject
        result("prompts") = prompts
        Return CreateSuccessResponse(requestId, result)

    End Function

    ''' <summary>
    ''' Like resources/read, it needs a session but no security option, and passes the prompt name
    ''' and raw arguments on to MCPPromptHandlers.
    ''' </summary>
    Friend Shared Function HandlePromptsGet(requestId As Object, params As JToken, session As MCPAuthenticatedSession) As String

        ' Check if session is authenticated
        If session Is Nothing Then
            Return CreateErrorResponse(requestId, -32002, "Authentication required. Provide Bearer token in Authorization header.")
        End If

        ' Update last activity time for session timeout tracking
        session.LastActivity = DateTime.UtcNow

        ' A missing params or a missing "name" gives Nothing, which is rejected with -32602.
        Dim promptName As String = params?.Value(Of String)("name")

        If String.IsNullOrEmpty(promptName) Then
            Return CreateErrorResponse(requestId, -32602, "Prompt name is required")
        End If

        ' Dispatch to appropriate prompt handler
        Try
            ' params?("arguments") may be Nothing, for example for troubleshoot_alarms, which
            ' declares no arguments.
            Return MCPPromptHandlers.HandlePromptGet(requestId, promptName, params?("arguments"), session)
        Catch ex As Exception
            Return CreateErrorResponse(requestId, -32603, "Prompt error: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Replies with an empty result object and touches no session. For id 1 this gives
    ''' {"jsonrpc":"2.0","id":1,"result":{}}.
    ''' </summary>
    Friend Shared Function HandlePing(requestId As Object) As String
        Return CreateSuccessResponse(requestId, New JObject)
    End Function

    ''' <summary>
    ''' Serializes without indentation, so each response is a single line. Every success path in
    ''' this class ends here.
    ''' </summary>
    Friend Shared Function CreateSuccessResponse(requestId As Object, result As JToken) As String
        Dim response As New JObject From {
            {"jsonrpc", "2.0"},
            {"id", GetIdToken(requestId)},
            {"result", result}
        }
        Return response.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>
    ''' Builds the JSON-RPC error shape. For example, id 3, code -32602 and "Tool name is required"
    ''' give {"jsonrpc":"2.0","id":3,"error":{"code":-32602,"message":"Tool name is required"}}.
    ''' </summary>
    Friend Shared Function CreateErrorResponse(requestId As Object, code As Integer, message As String) As String
        Dim response As New JObject From {
            {"jsonrpc", "2.0"},
            {"id", GetIdToken(requestId)},
            {"error", New JObject From {
                {"code", code},
                {"message", message}
            }}
        }
        Return response.ToString(Newtonsoft.Json.Formatting.None)
    End Function

    ''' <summary>
    ''' Turns the incoming id into a JToken that keeps its JSON type. Nothing and a JSON null both
    ''' become null, and any other JToken is returned as-is, so a string id stays quoted and a
    ''' number stays numeric.
    ''' </summary>
    Private Shared Function GetIdToken(requestId As Object) As JToken
        If requestId Is Nothing Then
            Return JValue.CreateNull()
        ElseIf TypeOf requestId Is JToken Then
            Dim token As JToken = DirectCast(requestId, JToken)
            If token.Type = JTokenType.Null Then
                Return JValue.CreateNull()
            End If
            Return token
        Else
            ' Plain CLR values are converted by Newtonsoft, so an Integer 5 becomes the JSON
            ' number 5 and a String "a" becomes "a".
            Return JToken.FromObject(requestId)
        End If
    End Function

End Class
