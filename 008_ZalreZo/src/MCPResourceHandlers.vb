' Serves two read-only resources over an MCP-style JSON-RPC interface: a capped sample of
' browsable tag names and a capped list of recorded system errors. HandleResourceRead routes the
' request to one of two private builders. Each builder checks the session's credentials for a
' named permission, then walks a shared collection under its SyncRoot lock. It returns the
' collected JSON as a string inside a single "contents" entry. Only unknown URIs and denied
' permissions become error responses; exceptions while reading are placed inside the successful
' payload.
Imports Newtonsoft.Json.Linq

Friend Class MCPResourceHandlers

    ''' <summary>
    ''' Handles resource read requests
    ''' </summary>
    Friend Shared Function HandleResourceRead(requestId As Object, uri As String, session As MCPAuthenticatedSession) As String
        Select Case uri.ToLower()
            Case "oas://tags/config"
                Return HandleTagConfigResource(requestId, session)

            Case "oas://system/logs"
                Return HandleSystemLogsResource(requestId, session)

            Case Else
                Return MCPProtocolHandler.CreateErrorResponse(requestId, -32602, $"Unknown resource URI: {uri}")
        End Select
    End Function

    Private Shared Function HandleTagConfigResource(requestId As Object, session As MCPAuthenticatedSession) As String

        ' Check permissions
        Dim Permissions As String = ""
        ' Permissions starts empty, and whatever text it holds after this call is appended to the
        ' denial message.
        If Not OASUsers.ValidUserID(session.Username, session.EncryptedPassword, "GetTagProperties", Permissions, False) Then
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32003, "Access denied: " & Permissions)
        End If

        ' Get tag configurations (limited to prevent overwhelming response)
        Dim configData As New JObject()

        Try
            Dim sampleTags As New JArray()

            ' The lock is held for the whole scan, including every per-tag browse check below.
            SyncLock CType(OASTags.m_Tags, ICollection).SyncRoot
                Dim count As Integer = 0
                For Each kvp As DictionaryEntry In CType(OASTags.m_Tags, IDictionary)
                    ' The count rises only for tags that pass the browse check, so up to 100
                    ' accessible tags are returned even if more than 100 entries must be scanned
                    ' to find them.
                    If count >= 100 Then Exit For ' Limit to 100 tags for performance

                    Dim tagName As String = kvp.Key.ToString()

                    If OASSecurity.Securities.CheckIfOKToBrowse(session.Username, session.EncryptedPassword, tagName, False) Then
                        Dim tagObj As New JObject()
                        tagObj("name") = tagName
                        sampleTags.Add(tagObj)
                        count += 1
                    End If
                Next
            End SyncLock

            ' tagCount is the size of the whole dictionary, not the number of accessible or
            ' returned tags, and it is read after the lock is released.
            configData("tagCount") = OASTags.m_Tags.Count
            configData("sampleTags") = sampleTags
            configData("note") = "This is a sample of the first 100 accessible tags. Use browse_tags tool for full listing."

        Catch ex As Exception
            ' An exception inside the loop skips the assignments above, so the payload then holds
            ' only "error" and is still sent as a success.
            configData("error") = ex.Message
        End Try

        ' Format as MCP resource response
        Dim contents As New JArray()
        contents.Add(New JObject From {
            {"uri", "oas://tags/config"},
            {"mimeType", "application/json"},
            {"text", configData.ToString()}
        })

        Dim result As New JObject()
        result("contents") = contents

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

    Private Shared Function HandleSystemLogsResource(requestId As Object, session As MCPAuthenticatedSession) As String

        ' Check permissions
        Dim Permissions As String = ""
        If Not OASUsers.ValidUserID(session.Username, session.EncryptedPassword, "GetSystemErrors", Permissions, False) Then
            Return MCPProtocolHandler.CreateErrorResponse(requestId, -32003, "Access denied: " & Permissions)
        End If

        Dim logsArray As New JArray()

        Try
            SyncLock CType(OASLogs.m_SystemErrors, ICollection).SyncRoot
                Dim count As Integer = 0
                For Each DeviceEntry In OASLogs.m_SystemErrors
                    For Each GroupEntry In DeviceEntry.Value
                        For Each ErrorEntry In GroupEntry.Value
                            ' Exit For leaves only this innermost loop, so the matching checks
                            ' after the group and device loops stop the scan at 50 entries in
                            ' total.
                            If count >= 50 Then Exit For ' Limit to 50 errors

                            Dim error_item As ClassSystemError = ErrorEntry.Value
                            Dim errorObj As New JObject()
                            ' The id joins the device, group and error keys with "|" so each entry
                            ' can be traced back to its place in the nested dictionaries.
                            errorObj("id") = DeviceEntry.Key & "|" & GroupEntry.Key & "|" & ErrorEntry.Key
                            errorObj("systemType") = error_item.SystemType
                            errorObj("group") = error_item.Group
                            errorObj("category") = error_item.Category
                            errorObj("message") = error_item.Message
                            ' "T" and "Z" are written literally by this format string, and
                            ' ErrorTime is not converted to UTC first.
                            errorObj("timestamp") = error_item.ErrorTime.ToString("yyyy-MM-ddTHH:mm:ss.fffZ")
                            errorObj("isError") = error_item.IsError

                            logsArray.Add(errorObj)
                            count += 1
                        Next
                        If count >= 50 Then Exit For
                    Next
                    If count >= 50 Then Exit For
                Next
            End SyncLock

        Catch ex As Exception
            ' The error object is appended after any entries already collected, so a partial list
            ' can precede it.
            Dim errorObj As New JObject()
            errorObj("error") = "Failed to retrieve logs: " & ex.Message
            logsArray.Add(errorObj)
        End Try

        ' Format as MCP resource response
        Dim contents As New JArray()
        contents.Add(New JObject From {
            {"uri", "oas://system/logs"},
            {"mimeType", "application/json"},
            {"text", logsArray.ToString()}
        })

        Dim result As New JObject()
        result("contents") = contents

        Return MCPProtocolHandler.CreateSuccessResponse(requestId, result)
    End Function

End Class
