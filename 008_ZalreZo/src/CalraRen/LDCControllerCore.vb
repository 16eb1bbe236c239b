' Static helpers behind REST endpoints that add, change, delete, list and read remote hosting
' server entries, and export or import them as CSV. Each write method takes one of two paths: when
' both networknode and ldc are blank it calls FENREVELNetwork directly with the session's user
' name and encrypted password; otherwise it sends the same command name and parameter array
' through RESTServiceModule.GetLDCData to the named node. Replies are arrays whose first element
' is "Success" or not and whose second holds a message. That text is searched for known phrases to
' choose 401 or 404, or else is returned in an ERROR Response, while a null reply throws
' RESTNetworkException.
Imports Microsoft.AspNetCore.Mvc
Imports System.Data
Imports System.IO
Imports FENREVELSecurity
Imports BrateRa
Imports System.Text

Namespace CalraRen
''' <summary>
''' Holds no state: every member is Shared and works only from its arguments, so the methods can be
''' called in any order.
''' </summary>
Public Class LDCControllerCore

#Region "CREATE"
    ''' <summary>
    ''' Sends "AddRemoteSCADAHostServer" with {1, EnableHosting, Server, HostingName} for each valid
    ''' item and collects failures instead of stopping. For example, with three groups where only
    ''' the second lacks HostingName, the first and third are sent and the reply is ERROR with one
    ''' message. Items already sent are not undone when a later one fails.
    ''' </summary>
    Public Shared Function CreateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of CalraRen.Messages.LDC), Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        Dim FailedResponses As New List(Of String)

        ' An empty list returns ERROR before any call is made.
        If groups.Count < 1 Then
            Dim ErrorResp As New CalraRen.Messages.Response With {.status = "ERROR"}
            ErrorResp.messages = New List(Of String)(New String() {"NO GROUPS DEFINED"})
            Return New ObjectResult(ErrorResp)
        End If

        For Each group As CalraRen.Messages.LDC In groups
            If (group.Server Is Nothing) = False And (group.HostingName Is Nothing) = False And (group.EnableHosting Is Nothing) = False Then

                Dim result As String()
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    result = FENREVELNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "AddRemoteSCADAHostServer", New Object() {1, group.EnableHosting, group.Server, group.HostingName})
                Else
                    ' The remote argument list puts 1 and an empty string where the local call
                    ' passes the user name, then the encrypted password, the command and the
                    ' nested parameter array.
                    result = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", {1, "", session.CryptPassword, "AddRemoteSCADAHostServer", New Object() {1, group.EnableHosting, group.Server, group.HostingName}}, networknode, ldc)
                End If

                ' A null reply throws out of the loop, so later groups are never sent while
                ' earlier ones stay applied.
                If result Is Nothing Then Throw New RESTNetworkException

                If result(0) <> "Success" Then
                    ' Server and hosting name prefix the reason from result(1), so the caller can
                    ' tell which item failed.
                    FailedResponses.Add("Server: " & group.Server & " Hosting Name: " & group.HostingName & " " & result(1))
                End If

            Else
                FailedResponses.Add("Server, HostingName, or EnableHosting is not defined.")
            End If
        Next

        Dim response As New CalraRen.Messages.Response With {.status = "OK"}
        response.messages = New List(Of String)(New String() {"CREATE COMPLETE"})

        If FailedResponses.Count > 0 Then

            For Each resp As String In FailedResponses
                ' A single security failure turns the whole reply into 401 and discards every
                ' other collected message.
                If resp.Contains("Invalid Security Access") Then Return New UnauthorizedResult
            Next

            response.status = "ERROR"
            response.messages = FailedResponses
        End If

        Return New ObjectResult(response)

    End Function

    ''' <summary>
    ''' Single-item form of CreateGroups: it rejects a null group or any missing field with ERROR,
    ''' then sends the same command and maps a failure reply the same way.
    ''' </summary>
    Public Shared Function CreateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As CalraRen.Messages.LDC, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        Dim result As String()
        If group Is Nothing Then
            Dim resp As New CalraRen.Messages.Response With {.status = "ERROR"}
            resp.messages = New List(Of String)(New String() {"GROUP NOT DEFINED"})
            Return New ObjectResult(resp)
        ElseIf (group.Server Is Nothing) Or (group.HostingName Is Nothing) Or (group.EnableHosting Is Nothing) Then
            Dim resp As New CalraRen.Messages.Response With {.status = "ERROR"}
            resp.messages = New List(Of String)(New String() {"Server, HostingName, or EnableHosting is not defined."})
            Return New ObjectResult(resp)
        Else
            If (group.Server Is Nothing) = False And (group.HostingName Is Nothing) = False And (group.EnableHosting Is Nothing) = False Then
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    result = FENREVELNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "AddRemoteSCADAHostServer", New Object() {1, group.EnableHosting, group.Server, group.HostingName})
                Else
                    result = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", {1, "", session.CryptPassword, "AddRemoteSCADAHostServer", New Object() {1, group.EnableHosting, group.Server, group.HostingName}}, networknode, ldc)
                End If
            End If

            ' The OK response is built first and then overwritten on failure; a null reply throws
            ' instead of using it.
            Dim response As New CalraRen.Messages.Response With {.status = "OK"}
            response.messages = New List(Of String)(New String() {"CREATE COMPLETE"})

            If result Is Nothing Then Throw New RESTNetworkException

            If result(0) <> "Success" Then
                Dim respMessage As String = result(1)
                ' Only the security phrase has its own status code here; any other failure text
                ' goes back as an ERROR message.
                If respMessage.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                response.status = "ERROR"
                response.messages = New List(Of String)(New String() {respMessage})
            End If

            Return New ObjectResult(response)

        End If

    End Function

#End Region

#Region "UPDATE"
    ''' <summary>
    ''' Works like CreateGroups but sends "RemoteSCADAHostServer". The parameter array carries the
    ''' "Server: … Hosting Name: …" text as its second element. A failure that contains "does not
    ''' exist" is also mapped to 404.
    ''' </summary>
    Public Shared Function UpdateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of CalraRen.Messages.LDC), Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        Dim FailedResponses As New List(Of String)

        If groups.Count < 1 Then
            Dim ErrorResp As New CalraRen.Messages.Response With {.status = "ERROR"}
            ErrorResp.messages = New List(Of String)(New String() {"NO GROUPS DEFINED"})
            Return New ObjectResult(ErrorResp)
        End If

        For Each group As CalraRen.Messages.LDC In groups

            If (group.Server Is Nothing) = False And (group.HostingName Is Nothing) = False And (group.EnableHosting Is Nothing) = False Then


                Dim result As String()
                ' This string is both the prefix of any failure message and an argument passed
                ' with the command.
                Dim partialerr As String = "Server: " & group.Server & " Hosting Name: " & group.HostingName
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    result = FENREVELNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "RemoteSCADAHostServer", {1, partialerr, group.EnableHosting, group.Server, group.HostingName})
                Else
                    result = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", {1, "", session.CryptPassword, "RemoteSCADAHostServer", New Object() {1, partialerr, group.EnableHosting, group.Server, group.HostingName}}, networknode, ldc)
                End If

                If result Is Nothing Then Throw New RESTNetworkException

                If result(0) <> "Success" Then
                    FailedResponses.Add(partialerr & " " & result(1))
                End If
            Else
                ' The same fixed text is recorded whichever of the three fields is missing.
                FailedResponses.Add("Update group failed, name was not specified.")
            End If

        Next

        Dim response As New CalraRen.Messages.Response With {.status = "OK"}
        response.messages = New List(Of String)(New String() {"UPDATE COMPLETE"})

        If FailedResponses.Count > 0 Then

            ' Messages are checked in list order and the first match decides. With failures ["A …
            ' does not exist", "B … Invalid Security Access"] the result is 404, not 401.
            For Each resp As String In FailedResponses
                If resp.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                ElseIf resp.Contains("does not exist") Then
                    Return New NotFoundResult()
                End If
            Next

            response.status = "ERROR"
            response.messages = FailedResponses
        End If

        Return New ObjectResult(response)

    End Function

    ''' <summary>
    ''' Single-item form of UpdateGroups, using the same validation, command, parameter array and
    ''' 401/404 mapping.
    ''' </summary>
    Public Shared Function UpdateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As CalraRen.Messages.LDC, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        If group Is Nothing Then
            Dim resp As New CalraRen.Messages.Response With {.status = "ERROR"}
            resp.messages = New List(Of String)(New String() {"GROUP NOT DEFINED"})
            Return New ObjectResult(resp)
        ElseIf (group.Server Is Nothing) Or (group.HostingName Is Nothing) Or (group.EnableHosting Is Nothing) Then
            Dim resp As New CalraRen.Messages.Response With {.status = "ERROR"}
            resp.messages = New List(Of String)(New String() {"Server, HostingName, or EnableHosting is not defined."})
            Return New ObjectResult(resp)
        Else
            Dim result As String()
            Dim partialmsg As String = "Server: " & group.Server & " Hosting Name: " & group.HostingName
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                result = FENREVELNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "RemoteSCADAHostServer", {1, partialmsg, group.EnableHosting, group.Server, group.HostingName})
            Else
                result = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", {1, "", session.CryptPassword, "RemoteSCADAHostServer", New Object() {1, partialmsg, group.EnableHosting, group.Server, group.HostingName}}, networknode, ldc)
            End If

            Dim response As New CalraRen.Messages.Response With {.status = "OK"}
            response.messages = New List(Of String)(New String() {"UPDATE COMPLETE"})

            If result Is Nothing Then Throw New RESTNetworkException

            ' A reply matching neither phrase comes back as ERROR with the node's own message as
            ' its only entry.
            If result(0) <> "Success" Then
                Dim respMessage As String = result(1)
                If respMessage.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                ElseIf respMessage.Contains("does not exist") Then
                    Return New NotFoundResult()
                End If
                response.status = "ERROR"
                response.messages = New List(Of String)(New String() {respMessage})
            End If

            Return New ObjectResult(response)
        End If

    End Function
#End Region

#Region "DELETE"
    ''' <summary>
    ''' Sends "DeleteRemoteSCADAHostServer" with {1, name}; name is passed as given, with no check
    ''' for null or blank.
    ''' </summary>
    Public Shared Function DeleteGroup(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult

        Dim result As String()

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            result = FENREVELNetwork.SecureSetOPCSystemsObject(session.Username, session.CryptPassword, "DeleteRemoteSCADAHostServer", New Object() {1, name})
        Else
            result = RESTServiceModule.GetLDCData("SecureSetOPCSystemsObject", {1, "", session.CryptPassword, "DeleteRemoteSCADAHostServer", New Object() {1, name}}, networknode, ldc)
        End If

        Dim response As New CalraRen.Messages.Response With {.status = "OK"}
        response.messages = New List(Of String)(New String() {"DELETE COMPLETE"})

        If result Is Nothing Then Throw New RESTNetworkException

        If result(0) <> "Success" Then
            Dim respMessage As String = result(1)
            If respMessage.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult
            ElseIf respMessage.Contains("Cannot Delete Alarm Logging Group") Then
                Return New NotFoundResult
            End If
            response.status = "ERROR"
            response.messages = New List(Of String)(New String() {respMessage})
        End If

        Return New ObjectResult(response)

    End Function

#End Region

#Region "GET"
    ''' <summary>
    ''' Get all connected and attempting-to-connect remote hosting nodes.
    ''' </summary>
    ''' <param name="session"></param>
    ''' <returns>200 with the names of the hosting nodes</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTrying(ByVal session As WebRESTSession, Optional ByVal networknode As String = Nothing) As IActionResult
        ' Asks for two lists; GetHostingNodes merges them, so a node in both appears once.
        Return GetHostingNodes(session, networknode, {"RemoteSCADAHostingNodesConnected", "RemoteSCADAHostingNodesThatAreTrying"})

    End Function

    ''' <summary>
    ''' Get all connected remote hosting nodes.
    ''' </summary>
    ''' <param name="session"></param>
    ''' <returns>200 with the names of the hosting nodes</returns>
    ''' <remarks></remarks>
    Public Shared Function GetConnected(ByVal session As WebRESTSession, Optional ByVal networknode As String = Nothing) As IActionResult
        Return GetHostingNodes(session, networknode, {"RemoteSCADAHostingNodesConnected"})

    End Function
    ''' <summary>
    ''' Runs each command in turn and merges the returned names. The remote path is used only when
    ''' networknode is non-blank and is not "localhost". A null, short or failed reply is skipped,
    ''' so the remaining commands still contribute. Only the security phrase ends the method early
    ''' with 401. The result is 200 even when no names were gathered.
    ''' </summary>
    Private Shared Function GetHostingNodes(ByVal session As WebRESTSession, ByVal networknode As String, ByVal cmds As String()) As IActionResult
        Dim groupList As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim useLdc As Boolean = Not String.IsNullOrWhiteSpace(networknode) AndAlso networknode <> "localhost"

        For Each cmd As String In cmds

            Dim result As Object() = Nothing

            If useLdc Then
                ' The ldc argument is always empty on this path; only networknode selects the
                ' target.
                result = RESTServiceModule.GetLDCData("SecureGetOPCSystemsObject", {1, "", session.CryptPassword, cmd, 1}, networknode, "")
            Else
                result = FENREVELNetwork.SecureGetOPCSystemsObject(session.Username, session.CryptPassword, cmd, 1)
            End If

            If result Is Nothing OrElse result.Length < 2 Then
                Continue For
            End If

            If CStr(result(0)) <> "Success" Then
                Dim respMessage As String = TryCast(result(1), String)
                If respMessage IsNot Nothing AndAlso respMessage.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                End If
                Continue For
            End If

            ' result(1) may arrive as String() or as Object(). Object elements are converted with
            ' ToString and nulls become "", which the loop below then drops.
            Dim stringArray As String() = TryCast(result(1), String())
            If stringArray Is Nothing Then
                Dim objArray As Object() = TryCast(result(1), Object())
                If objArray IsNot Nothing Then
                    stringArray = objArray.Select(Function(o) If(o Is Nothing, "", o.ToString())).ToArray()
                End If
            End If

            If stringArray IsNot Nothing Then
                For Each groupName As String In stringArray
                    ' HashSet.Add returns False for a name already seen in any letter case, so
                    ' "NodeA" followed by "nodea" keeps only "NodeA", the first spelling.
                    If Not String.IsNullOrEmpty(groupName) AndAlso seen.Add(groupName) Then
                        groupList.Add(groupName)
                    End If
                Next
            End If

        Next

        ' Sorting ignores case, so the final order does not depend on which command returned a
        ' name first.
        groupList.Sort(StringComparer.OrdinalIgnoreCase)

        ' The anonymous object serializes as an object with a single nodes array.
        Return New OkObjectResult(New With {.nodes = groupList.ToArray()})

    End Function
    ''' <summary>
    ''' Get specified group, returns 200 for success, 404 If not found, 401 if unauthorized
    ''' </summary>
    ''' <param name="cryptpassword"></param>
    ''' <param name="GetAllGroups">Return all groups instead of only the named one</param>
    ''' <param name="name">Specify the Name of the group you want to return.</param>
    ''' <returns>Specified Group as Messages.LDC, or a list of all groups</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGroupProperties(ByVal un As String, ByVal cryptpassword As String, ByVal GetAllGroups As Boolean, ByVal name As String, ByVal networknode As String, ByVal ldc As String) As IActionResult

        ' Validate the user
        If un = "" Then Return New UnauthorizedResult

        ' An empty user name has already returned 401 above. The local call goes to OASLDC, while
        ' the remote call sends a shorter argument list in the same format the other remote calls
        ' use.
        Dim result As Object()
        ' The local path reads through OASLDC rather than FENREVELNetwork.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            result = OASLDC.SecureGetLDCProperties(un, cryptpassword, name, 1, False, 1, GetAllGroups)
        Else
            result = RESTServiceModule.GetLDCData("SecureGetLDCProperties", {1, "", cryptpassword, name, 1, GetAllGroups}, networknode, ldc)
        End If

        ' Unlike GetHostingNodes, a missing or short reply here throws rather than being skipped.
        If result Is Nothing OrElse result.Length < 2 Then Throw New RESTNetworkException

        Select Case CStr(result(0))
            Case "Success"
                Dim Results As New List(Of ZalreZo.CalraRen.Messages.LDC)
                ' result(1) lists the property names and result(2) holds the values. With
                ' GetAllGroups it is an array of rows; otherwise it is one row, which is wrapped
                ' so the loop below handles both cases.
                Dim PropertyItemNames As String() = result(1)
                Dim ResultSet As Object()
                If GetAllGroups Then
                    ResultSet = result(2)
                Else
                    ResultSet = New Object() {result(2)}
                End If
                Dim values As Object()

                Dim PropertyPairs As New Dictionary(Of String, Object)
                ' Maps each property name to its column index. Empty names are skipped and the
                ' first index wins for duplicates. For example, {"name","Server","","HostingName"}
                ' gives name→0, Server→1, HostingName→3. Keys are case-sensitive, so the lookups
                ' below need exact spelling.
                For prop As Integer = 0 To PropertyItemNames.GetLength(0) - 1
                    If PropertyItemNames(prop) <> "" Then
                        If PropertyPairs.ContainsKey(PropertyItemNames(prop)) = False Then PropertyPairs.Add(PropertyItemNames(prop), prop)
                    End If
                Next

                For Each resultItem As Object In ResultSet
                    values = resultItem
                    Dim LDCResult As New ZalreZo.CalraRen.Messages.LDC

                    'Put our results into the object
                    Dim ValueIndex As Integer
                    ' A field is copied only when its column exists and its value is not null;
                    ' otherwise the new LDC keeps that field's default. Type conversion happens at
                    ' assignment.
                    If PropertyPairs.ContainsKey("name") Then
                        ValueIndex = PropertyPairs.Item("name")
                        If values(ValueIndex) IsNot Nothing Then LDCResult.name = values(ValueIndex)
                    End If
                    If PropertyPairs.ContainsKey("Server") Then
                        ValueIndex = PropertyPairs.Item("Server")
                        If values(ValueIndex) IsNot Nothing Then LDCResult.Server = values(ValueIndex)
                    End If
                    If PropertyPairs.ContainsKey("HostingName") Then
                        ValueIndex = PropertyPairs.Item("HostingName")
                        If values(ValueIndex) IsNot Nothing Then LDCResult.HostingName = values(ValueIndex)
                    End If
                    If PropertyPairs.ContainsKey("EnableHosting") Then
                        ValueIndex = PropertyPairs.Item("EnableHosting")
                        If values(ValueIndex) IsNot Nothing Then LDCResult.EnableHosting = values(ValueIndex)
                    End If
                    If PropertyPairs.ContainsKey("Connected") Then
                        ValueIndex = PropertyPairs.Item("Connected")
                        If values(ValueIndex) IsNot Nothing Then LDCResult.Connected = values(ValueIndex)
                    End If

                    Results.Add(LDCResult)
                Next

                If GetAllGroups Then
                    Return New ObjectResult(Results)
                Else
                    ' In single mode there is exactly one row, so the first result is the
                    ' requested group.
                    Return New ObjectResult(Results.Item(0))
                End If

            Case Else
                Dim respMessage As String = result(1)
                If respMessage.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                ElseIf respMessage.Contains("Does Not Exist") Then
                    Return New NotFoundResult()
                End If
                ' Any other failure text is raised as a plain Exception carrying the node's
                ' message.
                Throw New Exception(respMessage)

        End Select


    End Function
#End Region


    ''' <summary>
    ''' Returns CSV text rather than an action result, so an invalid user throws
    ''' UnauthorizedAccessException instead of yielding 401. The header line is always written
    ''' first.
    ''' </summary>
    Public Shared Function ExportCSVLDC(ByVal session As WebRESTSession) As String

        Dim tUser As String = ""
        If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetRemoteSCADAHostServers", tUser, False) Then Throw New UnauthorizedAccessException

        Dim response As New StringBuilder

        response.AppendLine(OASLDC.localRemoteSCADAHostServersCSVHeaderString)
        ' Reads from OASLDC locally; this method takes no networknode or ldc and so never uses the
        ' remote path.
        Dim result As String() = OASLDC.localGetCSVRemoteSCADAHostServers()

        If result IsNot Nothing Then
            ' A null reply, or one whose first element is "Error", leaves only the header. An
            ' empty array passes this check but adds no rows.
            If result.Length < 1 OrElse result(0) <> "Error" Then
                For Each item As String In result
                    ' The "Success" marker is skipped so that only data rows follow the header.
                    If item <> "Success" Then
                        response.AppendLine(item)
                    End If
                Next
            End If
        End If

        Return response.ToString()

    End Function

    ''' <summary>
    ''' The rights check uses "AddRemoteSCADAHostServers", and a failure returns 401 before the body
    ''' is read.
    ''' </summary>
    Public Shared Function ImportCSVLDC(ByVal session As WebRESTSession, ByVal body As Stream) As IActionResult

        Dim tUser As String = ""
        If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "AddRemoteSCADAHostServers", tUser, False) Then Return New UnauthorizedResult

        ' create a StreamReader object from the request body stream
        Dim reader As New StreamReader(body)
        Dim csvString As String = reader.ReadToEnd
        ' Closing the StreamReader also closes the request body stream it wraps.
        reader.Close()

        ' Splitting on CR and LF with RemoveEmptyEntries keeps CRLF endings from producing blank
        ' rows. For example, "h\r\nrow1\r\n" gives {"h","row1"}.
        ' UDPBroadcastControllerCore.CSVImportResult turns the import reply into the action
        ' result.
        Return UDPBroadcastControllerCore.CSVImportResult(OASLDC.localCSVImportRemoteSCADAHostServers(csvString.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)))

    End Function

End Class

End Namespace
