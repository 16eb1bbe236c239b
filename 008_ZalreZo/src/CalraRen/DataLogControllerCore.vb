' Connects the data-logging REST actions to the data-logging engine. Create and update flatten a
' DataLog through GetNamesAndValues into a name array and a value array and pass both to
' SecureSetDB_Parameter_Values, either on FENREVELDataLog or through GetLDCData. Delete,
' connection test and table check send only a group name. GetGroupProperties works the other way,
' rebuilding DataLog objects, their field lists and their tag/alias lists from the engine's name
' list and value arrays. Every method is Shared and keeps no state between calls, so calls can
' come in any order.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
    ''' <summary>
    ''' Shared helpers behind the data-logging REST endpoints. Each action goes to the local engine
    ''' only when both networknode and ldc are blank, and is relayed through GetLDCData when either
    ''' is set. The HTTP outcome is chosen by matching substrings of the engine's reply text.
    ''' "Invalid Security Access" becomes 401. Where it is checked, "does not exist" or "Cannot
    ''' Delete Data Logging Group" becomes 404. Rewording those engine messages therefore changes
    ''' the status code. A reply of Nothing from either path is raised as RESTNetworkException.
    ''' </summary>
    Public Class DataLogControllerCore

        ''' <summary>
        ''' Creates each group in list order and reports one combined result. A group without a name
        ''' is not sent and only adds a message. Every engine call stands on its own. A failure
        ''' partway through, or a RESTNetworkException from a later group, leaves the earlier groups
        ''' already created, and nothing here undoes them. An empty list is answered with an ERROR
        ''' body.
        ''' </summary>
        Public Shared Function CreateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of DataLog), Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            ' Collects one message per named group the engine did not answer with "Success" and
            ' one per unnamed group. It is the only state carried from one loop pass to the next.
            ' If it is still empty after the loop, every group was named and reported success, and
            ' the OK body is returned.
            Dim logger As List(Of String) = New List(Of String)
            ' Checked before any engine call, so an empty list causes no call at all. The list
            ' itself is dereferenced here, so a list of Nothing raises NullReferenceException
            ' instead of producing the ERROR body.
            If groups.Count < 1 Then
                Dim error_response As New Response With {
                    .status = "ERROR",
                    .messages = New List(Of String)({"NO GROUPS DEFINED"})
                }
                ' ObjectResult is built without a status code, so ASP.NET Core sends this ERROR
                ' body with HTTP 200. Clients must read the status field, not just the HTTP code.
                Return New ObjectResult(error_response)
            Else
                ' Groups go to the engine one at a time, in list order. Duplicate names are not
                ' detected here. Each occurrence is sent as its own call, and its reply is judged
                ' on its own, so the outcome of a repeated create is whatever the engine reports
                ' for the second call.
                For Each group As DataLog In groups
                    ' Runs before the name check, so the object is flattened even for an unnamed
                    ' group whose arrays are then never sent. The result must hold a String array
                    ' at index 0 and an Object array at index 1, or the casts below throw
                    ' InvalidCastException.
                    Dim names_and_values() As Object = group.GetNamesAndValues()
                    Dim func_names() As String = CType(names_and_values(0), String())
                    Dim func_values() As Object = CType(names_and_values(1), Object())
                    ' Starts as Nothing so that the variable has a defined value before either
                    ' branch assigns it.
                    Dim response() As String = Nothing
                    ' Only Nothing counts as a missing name. An empty or whitespace name is still
                    ' sent to the engine, and the engine's reply decides whether it counts as a
                    ' failure.
                    If group.Name IsNot Nothing Then
                        ' Copied once so that the engine call and the message prefix below use the
                        ' same text.
                        Dim name As String = group.Name
                        ' "And" evaluates both tests. Local mode needs both networknode and ldc to
                        ' be blank, where whitespace-only counts as blank.
                        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                            ' The True after the 2 is the only argument that differs from the
                            ' update path, which passes False there. The same holds for the last
                            ' element of the relayed array.
                            response = FENREVELDataLog.SecureSetDB_Parameter_Values(session.Username, session.CryptPassword, func_names, func_values, name, 2, True, False, False)
                        Else
                            ' The relayed array carries an empty string where the local call
                            ' passes the user name, and it has no counterpart for the local call's
                            ' last two False arguments.
                            response = GetLDCData("SecureSetDB_Parameter_Values", {1, "", session.CryptPassword, func_names, func_values, name, True}, networknode, ldc)
                        End If
                        ' Nothing means no reply arrived. It aborts the whole batch with an
                        ' exception instead of adding a message. A failed reply is expected to
                        ' carry its message at index 1.
                        If response Is Nothing Then
                            ' Because this throws from inside the loop, no Response body is
                            ' returned for the batch. The messages gathered so far are discarded,
                            ' and the groups created before this one stay created.
                            Throw New RESTNetworkException
                        ElseIf response(0) <> "Success" Then
                            ' The group name is prefixed so that combined messages stay traceable.
                            ' A failure for a group named Line1 reads "Line1 " followed by the
                            ' engine text.
                            logger.Add(name & " " & response(1))
                        End If
                    Else
                        ' Carries no group identifier, since there is no name to show. Two unnamed
                        ' groups therefore add two identical messages, and the caller can only
                        ' match them to groups by counting.
                        logger.Add("Create group failed, name was not specified.")
                    End If
                Next
                ' Built in advance as the success body. When messages were collected, only its
                ' status and messages are replaced, so the same object serves both outcomes.
                Dim api_response As New Response With {
                    .status = "OK",
                    .messages = New List(Of String)({"CREATE COMPLETE"})
                }
                ' A single "Invalid Security Access" message anywhere turns the whole batch into a
                ' bare 401. All other messages are dropped, even when other groups succeeded or
                ' failed for other reasons.
                If logger.Count > 0 Then
                    ' The whole list is scanned for the security phrase before any ERROR body is
                    ' formed, so the position of the unauthorized group in the batch does not
                    ' matter.
                    For Each log As String In logger
                        If log.Contains("Invalid Security Access") Then
                            Return New UnauthorizedResult()
                        End If
                    Next
                    ' Any other failure keeps the collected messages, one per failed or unnamed
                    ' group, under status ERROR, still with HTTP 200.
                    api_response.status = "ERROR"
                    ' The message list is used as it stands, in group order. Groups A (engine text
                    ' "x failed"), an unnamed group and B (success) give the messages "A x failed"
                    ' and "Create group failed, name was not specified.".
                    api_response.messages = logger
                End If
                ' Both the OK body and the ERROR body leave through this return without a status
                ' code, so they differ only in their status field and messages.
                Return New ObjectResult(api_response)
            End If
        End Function

        ''' <summary>
        ''' A non-Nothing name argument wins over group.Name and is written into the passed object,
        ''' so the caller's DataLog is changed. With name Nothing, group.Name is sent as it is.
        ''' </summary>
        Public Shared Function CreateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As DataLog, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            ' Checked before the name argument is looked at, so with a Nothing group the name
            ' argument has no effect and no engine call is made. The ERROR body goes out with HTTP
            ' 200.
            If group Is Nothing Then
                Dim error_response As New Response With {
                    .status = "ERROR",
                    .messages = New List(Of String)({"GROUP NOT DEFINED"})
                }
                Return New ObjectResult(error_response)
            Else
                ' Holds the name actually sent to the engine, taken from the argument or from the
                ' object.
                Dim group_name As String
                ' Only Nothing lets the object's own name through. An empty string argument counts
                ' as given, replaces group.Name with "" and is sent as the name.
                If name Is Nothing Then
                    ' Unlike CreateGroups, nothing here checks group.Name for Nothing, so a group
                    ' without a name goes to the engine with a Nothing name and the engine's reply
                    ' decides the result.
                    group_name = group.Name
                Else
                    group_name = name
                    ' Assigned before GetNamesAndValues, so the object's own name agrees with the
                    ' name passed to the engine.
                    group.Name = name
                End If
                ' Flattened after any rename, so the name and value arrays carry the final name.
                Dim names_and_values() As Object = group.GetNamesAndValues()
                Dim func_names() As String = CType(names_and_values(0), String())
                Dim func_values() As Object = CType(names_and_values(1), Object())
                ' Declared without a starting value. Both branches of the following If assign it
                ' before it is read.
                Dim response() As String
                ' Uses the same blank rule as the batch methods. A single non-blank networknode or
                ' ldc is enough to relay the call.
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' The same literal arguments as the per-group local call in CreateGroups, with
                    ' group_name in place of the loop variable.
                    response = FENREVELDataLog.SecureSetDB_Parameter_Values(session.Username, session.CryptPassword, func_names, func_values, group_name, 2, True, False, False)
                Else
                    ' The relayed array mirrors the one in CreateGroups. Only the name comes from
                    ' group_name.
                    response = GetLDCData("SecureSetDB_Parameter_Values", {1, "", session.CryptPassword, func_names, func_values, group_name, True}, networknode, ldc)
                End If
                ' Stays the answer when the engine returns "Success". The branches below either
                ' replace its contents or return a different result.
                Dim api_response As New Response With {
                    .status = "OK",
                    .messages = New List(Of String)({"CREATE COMPLETE"})
                }
                ' The OK body built above is kept unless the engine reports something other than
                ' "Success".
                If response Is Nothing Then
                    ' No body is produced. The exception leaves this method and is handled by
                    ' whatever calls it.
                    Throw New RESTNetworkException
                ElseIf response(0) <> "Success" Then
                    ' Read only on a failure reply, which must therefore have at least two
                    ' elements. A one-element failure reply throws IndexOutOfRangeException here.
                    Dim eng_response As String = response(1)
                    ' Contains is used rather than equality because the engine message can carry
                    ' more text around the phrase.
                    If eng_response.Contains("Invalid Security Access") Then
                        ' A bare 401 with no body. The engine text is not passed on.
                        Return New UnauthorizedResult()
                    Else
                        ' Unlike the batch version, the single-group error message carries no
                        ' group-name prefix. The caller gets the engine text exactly as it came.
                        api_response.status = "ERROR"
                        ' Replaces the "CREATE COMPLETE" message instead of adding to it, so an
                        ' ERROR body holds exactly one message.
                        api_response.messages = New List(Of String)({eng_response})
                    End If
                End If
                ' Returned without a status code, so OK and ERROR bodies alike reach the client
                ' with HTTP 200.
                Return New ObjectResult(api_response)
            End If
        End Function

        ''' <summary>
        ''' Same flow as CreateGroups, with the create flag False, plus one more mapping: a message
        ''' containing "does not exist" ends the batch with 404. Groups sent before a failure stay
        ''' updated.
        ''' </summary>
        Public Shared Function UpdateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of DataLog), Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            ' Serves the same purpose as in CreateGroups. One entry is added per failed or unnamed
            ' group, in list order.
            Dim logger As List(Of String) = New List(Of String)
            ' An empty list gets the same ERROR body as in CreateGroups, and no engine call is
            ' made.
            If groups.Count < 1 Then
                Dim error_response As New Response With {
                    .status = "ERROR",
                    .messages = New List(Of String)({"NO GROUPS DEFINED"})
                }
                Return New ObjectResult(error_response)
            Else
                ' Unlike CreateGroups, the object is flattened only after its name has been
                ' confirmed, so unnamed groups are never turned into arrays.
                For Each group As DataLog In groups
                    ' As in CreateGroups, only Nothing is rejected here. An empty name is sent on
                    ' to the engine.
                    If group.Name IsNot Nothing Then
                        Dim names_and_values() As Object = group.GetNamesAndValues()
                        Dim func_names() As String = CType(names_and_values(0), String())
                        Dim func_values() As Object = CType(names_and_values(1), Object())
                        ' Starts as Nothing so that the Nothing check below always reads an
                        ' assigned variable.
                        Dim response() As String = Nothing
                        Dim name As String = group.Name
                        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                            ' Matches the local create call except for the False after the 2.
                            response = FENREVELDataLog.SecureSetDB_Parameter_Values(session.Username, session.CryptPassword, func_names, func_values, name, 2, False, False, False)
                        Else
                            ' Matches the relayed create array except for the final False.
                            response = GetLDCData("SecureSetDB_Parameter_Values", {1, "", session.CryptPassword, func_names, func_values, name, False}, networknode, ldc)
                        End If
                        ' Nothing from either path aborts the batch. Groups already sent stay
                        ' updated, and the messages collected so far are lost.
                        If response Is Nothing Then
                            Throw New RESTNetworkException
                        ElseIf response(0) <> "Success" Then
                            ' Uses the same prefix rule as the create batch, so messages stay
                            ' traceable to their group by name.
                            logger.Add(name & " " & response(1))
                        End If
                    Else
                        ' Like the create message, it names no group, so repeated unnamed entries
                        ' give identical messages.
                        logger.Add("Update group failed, name was not specified.")
                    End If
                Next
                ' Built in advance with "UPDATE COMPLETE". It stays unchanged only when no message
                ' was collected.
                Dim api_response As New Response With {
                    .status = "OK",
                    .messages = New List(Of String)({"UPDATE COMPLETE"})
                }
                If logger.Count > 0 Then
                    ' Messages are checked in the order the groups came in, and the first match
                    ' decides. {"A ... does not exist", "B ... Invalid Security Access"} returns
                    ' 404; the reverse order returns 401.
                    For Each log As String In logger
                        If log.Contains("Invalid Security Access") Then
                            Return New UnauthorizedResult()
                        ElseIf log.Contains("does not exist") Then
                            ' A bare 404 with no body. It is returned as soon as the first "does
                            ' not exist" message is reached, even when other groups in the batch
                            ' were updated.
                            Return New NotFoundResult()
                        End If
                    Next
                    ' Reached only when no message matched either phrase. The status becomes ERROR
                    ' and the HTTP code stays 200.
                    api_response.status = "ERROR"
                    ' Every collected message is returned in group order, including messages about
                    ' unnamed groups.
                    api_response.messages = logger
                End If
                ' Used for both the OK outcome and the ERROR outcome, with no explicit status
                ' code.
                Return New ObjectResult(api_response)
            End If
        End Function

        ''' <summary>
        ''' Same as CreateGroup with the create flag False. A name argument still overwrites
        ''' group.Name on the passed object, and "does not exist" gives 404.
        ''' </summary>
        Public Shared Function UpdateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As DataLog, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            ' A Nothing group is rejected before the name argument is applied, so the caller's
            ' name is ignored and no engine call takes place.
            If group Is Nothing Then
                Dim error_response As New Response With {
                    .status = "ERROR",
                    .messages = New List(Of String)({"GROUP NOT DEFINED"})
                }
                Return New ObjectResult(error_response)
            Else
                ' Holds the name sent to the engine. It follows the same precedence as in
                ' CreateGroup.
                Dim group_name As String
                ' An empty string argument counts as given here as well and overwrites the
                ' object's name.
                If name Is Nothing Then
                    group_name = group.Name
                Else
                    group_name = name
                    ' The caller's DataLog keeps this name after the call returns, whatever the
                    ' engine replies.
                    group.Name = name
                End If
                ' Flattened after the rename, so the arrays carry the name that is sent.
                Dim names_and_values() As Object = group.GetNamesAndValues()
                Dim func_names() As String = CType(names_and_values(0), String())
                Dim func_values() As Object = CType(names_and_values(1), Object())
                Dim response() As String
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' Matches the CreateGroup local call except for the False after the 2.
                    response = FENREVELDataLog.SecureSetDB_Parameter_Values(session.Username, session.CryptPassword, func_names, func_values, group_name, 2, False, False, False)
                Else
                    ' Matches the CreateGroup relayed array except for the final False.
                    response = GetLDCData("SecureSetDB_Parameter_Values", {1, "", session.CryptPassword, func_names, func_values, group_name, False}, networknode, ldc)
                End If
                ' The default answer. Only a non-"Success" reply changes it or replaces it with
                ' another result.
                Dim api_response As New Response With {
                    .status = "OK",
                    .messages = New List(Of String)({"UPDATE COMPLETE"})
                }
                ' Nothing from either path is raised as an exception instead of being mapped to a
                ' status code.
                If response Is Nothing Then
                    Throw New RESTNetworkException
                ElseIf response(0) <> "Success" Then
                    ' A failure reply must have at least two elements, since index 1 is read with
                    ' no length check.
                    Dim eng_response As String = response(1)
                    ' The security phrase is tested first, so a message containing both "Invalid
                    ' Security Access" and "does not exist" yields 401, not 404.
                    If eng_response.Contains("Invalid Security Access") Then
                        Return New UnauthorizedResult()
                    ElseIf eng_response.Contains("does not exist") Then
                        ' A bare 404 with no body. The engine text is dropped.
                        Return New NotFoundResult()
                    Else
                        ' Any other engine failure becomes an ERROR body with HTTP 200.
                        api_response.status = "ERROR"
                        ' The engine text becomes the only message, with no group-name prefix.
                        api_response.messages = New List(Of String)({eng_response})
                    End If
                End If
                ' Leaves without a status code, so the client must read the status field to tell
                ' success from failure.
                Return New ObjectResult(api_response)
            End If
        End Function

        ''' <summary>
        ''' The name goes to the engine unchanged. Any engine message containing "Cannot Delete Data
        ''' Logging Group" is reported as 404, whatever its cause. The trailing False on the local
        ''' call has no counterpart in the relayed array.
        ''' </summary>
        Public Shared Function DeleteGroup(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            ' A plain copy of the argument. The local call uses this copy and the relayed call
            ' uses name, so both paths send the same value. Neither path checks for a Nothing or
            ' empty name.
            Dim group_name As String = name
            Dim response() As String
            ' Follows the same blank rule as the other methods. Relaying happens when either value
            ' has text.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' Goes to SecureRemoveDB rather than the parameter setter. The group name is the
                ' only group-specific argument.
                response = FENREVELDataLog.SecureRemoveDB(session.Username, session.CryptPassword, group_name, False)
            Else
                ' The relayed array has four elements: 1, an empty string where the local call has
                ' the user name, the encrypted password and the name.
                response = GetLDCData("SecureRemoveDB", {1, "", session.CryptPassword, name}, networknode, ldc)
            End If
            ' Holds "DELETE COMPLETE" until a failure reply replaces its contents.
            Dim api_response As New Response With {
                .status = "OK",
                .messages = New List(Of String)({"DELETE COMPLETE"})
            }
            ' No reply aborts the delete with an exception, so the caller cannot tell from this
            ' method whether the group was removed.
            If response Is Nothing Then
                Throw New RESTNetworkException
            ElseIf response(0) <> "Success" Then
                ' Index 1 is read with no length check, so a failure reply must have at least two
                ' elements.
                Dim eng_response As String = response(1)
                ' Tested before the delete-specific phrase, so a message containing both gives
                ' 401.
                If eng_response.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                ElseIf eng_response.Contains("Cannot Delete Data Logging Group") Then
                    ' A bare 404. Any engine failure whose text contains the phrase ends here,
                    ' even when its cause is not a missing group.
                    Return New NotFoundResult()
                Else
                    ' Covers every other failure, with HTTP 200 and status ERROR.
                    api_response.status = "ERROR"
                    ' The engine text replaces the success message as the single entry.
                    api_response.messages = New List(Of String)({eng_response})
                End If
            End If
            ' Returned with no explicit status code, so both OK and ERROR bodies arrive as HTTP
            ' 200.
            Return New ObjectResult(api_response)
        End Function

        ''' <summary>
        ''' A failed connection test is not treated as an error here. Whatever status and message
        ''' the engine reports are passed through in a 200 body. Only "Invalid Security Access" in
        ''' the message changes the result, to 401.
        ''' </summary>
        Public Shared Function TestConnection(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            ' Filled by one of the two branches below and then checked for Nothing or emptiness
            ' before use.
            Dim response() As String
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' Only the group name identifies what to test. No other connection details are
                ' passed from here.
                response = FENREVELDataLog.SecureTestDBConnection(session.Username, session.CryptPassword, name)
            Else
                ' The relayed array follows the same four-element layout as the delete call.
                response = GetLDCData("SecureTestDBConnection", {1, "", session.CryptPassword, name}, networknode, ldc)
            End If
            ' An empty array counts as no reply as well, since index 0 is read next.
            If response Is Nothing OrElse response.Length = 0 Then
                Throw New RESTNetworkException
            End If
            ' A Nothing status becomes "", and a one-element reply gets the message "".
            Dim status As String = If(response(0), "")
            ' Unlike the status, an element that is present is taken as it stands, with no ""
            ' substitution.
            Dim message As String = If(response.Length > 1, response(1), "")
            ' Only the message is searched for the security phrase. The status text is never
            ' inspected.
            If message.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            Else
                ' The body is an anonymous object with exactly two properties, status and message,
                ' taken from reply elements 0 and 1. OkObjectResult sets HTTP 200 explicitly.
                Return New OkObjectResult(New With {.status = status, .message = message})
            End If
        End Function

        ''' <summary>
        ''' The engine reply is returned unchanged as the 200 body, with no check of its contents
        ''' and no security-phrase mapping. An engine-side failure, including a permission failure,
        ''' therefore also arrives as 200. Only Nothing raises RESTNetworkException.
        ''' </summary>
        Public Shared Function VerifyTable(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
            ' Declared as Object so that whatever either path returns can be passed through
            ' without a cast or a check of its shape.
            Dim response As Object
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' The table name is the only group-specific argument. Success or failure lives
                ' entirely inside the returned value.
                response = FENREVELDataLog.SecureVerifyTable(session.Username, session.CryptPassword, name)
            Else
                ' Uses the same four-element relayed layout as the delete and connection-test
                ' calls.
                response = GetLDCData("SecureVerifyTable", {1, "", session.CryptPassword, name}, networknode, ldc)
            End If
            ' Nothing is the only reply this method treats as a failure.
            If response Is Nothing Then
                Throw New RESTNetworkException
            Else
                ' The reply is serialized as it stands, so the client sees the engine's own
                ' structure.
                Return New OkObjectResult(response)
            End If
        End Function

        ''' <summary>
        ''' Unlike the other methods, this one takes the user name and encrypted password directly
        ''' instead of a session. networknode and ldc are required parameters, but blank values for
        ''' both still select the local engine.
        ''' </summary>
        Public Shared Function GetGroupProperties(ByVal un As String, ByVal cryptpassword As String, ByVal GetAllGroups As Boolean, ByVal name As String, ByVal networknode As String, ByVal ldc As String) As IActionResult
            ' In Visual Basic, "=" on strings treats Nothing as equal to "", so a missing user
            ' name or password is rejected here exactly like an empty one, before any engine call
            ' is made.
            If un = "" Or cryptpassword = "" Then
                ' A bare 401 returned before any engine call. With Or, both comparisons are
                ' evaluated, which is harmless here because neither has side effects.
                Return New UnauthorizedResult()
            Else
                ' Object rather than String, because the reply mixes a status string, a string
                ' array of names and nested value arrays.
                Dim response() As Object
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' GetAllGroups is passed through as the last argument. The literal 1, False, 1
                    ' are sent as they stand.
                    response = FENREVELDataLog.SecureGetDataLogProperties(un, cryptpassword, name, 1, False, 1, GetAllGroups)
                Else
                    ' The relayed argument array does not mirror the local call. It begins with 1
                    ' and an empty string instead of the user name, and it omits the local call's
                    ' False argument. Its order has to match what the remote side expects for this
                    ' method name.
                    response = GetLDCData("SecureGetDataLogProperties", {1, "", cryptpassword, name, 1, GetAllGroups}, networknode, ldc)
                End If
                ' Index 1 is read in both branches below, hence the minimum length of two.
                If response Is Nothing OrElse response.Length < 2 Then
                    ' Checked before element 0 is read, so a short or missing reply aborts with an
                    ' exception and never reaches the property mapping.
                    Throw New RESTNetworkException
                End If
                ' On success the engine replies {status, names, values}. With GetAllGroups,
                ' element 2 is an array holding one {status, values} entry per group. Otherwise
                ' element 2 is that single entry, so it is wrapped in a one-element array and both
                ' cases share the loop below.
                If CStr(response(0)) = "Success" Then
                    ' Collects one DataLog per entry that reported success, in the order the
                    ' engine listed them.
                    Dim data_groups As New List(Of DataLog)
                    ' The names must arrive as a String array; anything else in element 1 throws
                    ' InvalidCastException.
                    Dim names() As String = CType(response(1), String())
                    ' Always ends up as an array of group entries, whatever the GetAllGroups
                    ' setting, so one loop handles both modes.
                    Dim values() As Object
                    If GetAllGroups Then
                        ' In all-groups mode, element 2 must itself be an Object array. Any other
                        ' type throws InvalidCastException.
                        values = CType(response(2), Object())
                    Else
                        ' The braces build a new one-element Object array around element 2, so the
                        ' loop runs exactly once.
                        values = CType({response(2)}, Object())
                    End If
                    ' Reassigned on every pass to the current group entry.
                    Dim val() As Object
                    ' Values are stored boxed as Object, which is why each lookup below converts
                    ' back with CType to Int32.
                    Dim props As New Dictionary(Of String, Object)
                    ' Maps each engine property name to its position so values can be looked up by
                    ' name. Empty names are skipped, and for a repeated name the first position
                    ' wins. For example, names {"Name", "", "LoggingRate", "Name"} give Name -> 0
                    ' and LoggingRate -> 2. The same positions index every group's value array, so
                    ' each value array must be aligned with this one name list.
                    For i As Int32 = 0 To names.GetLength(0) - 1
                        ' The "<>" comparison treats Nothing like "", so Nothing entries in the
                        ' name list are skipped as well as empty ones.
                        If names(i) <> "" AndAlso Not props.ContainsKey(names(i)) Then
                            ' The value stored is the position in the name list, which every
                            ' group's value array is indexed by.
                            props.Add(names(i), i)
                        End If
                    Next
                    ' Shared by every property block below. Each block sets it before reading it,
                    ' so no value carries over from one block to the next.
                    Dim idx As Integer
                    ' Runs once per entry. Any exception inside the body ends the whole request,
                    ' so no partial list is ever returned.
                    For Each v As Object In values
                        ' Each entry must be an Object array whose element 0 is a status and
                        ' element 1 the value array.
                        val = CType(v, Object())
                        ' A group whose own entry does not report "Success" is left out silently.
                        ' The list returned for all groups can therefore be shorter than the
                        ' number of groups, or empty.
                        If CStr(val(0)) = "Success" Then
                            ' newvals is indexed by the positions stored in props, so it must have
                            ' at least as many elements as the largest position looked up.
                            Dim newvals() As Object = CType(val(1), Object())
                            ' Each entry starts from a fresh DataLog. Properties the reply does
                            ' not supply keep the values the DataLog constructor gives them.
                            Dim newgroup As New DataLog
                            ' Every block below follows one rule. A property is copied only when
                            ' the engine's name list contains it and the value at that position is
                            ' not Nothing; otherwise the DataLog default stays. Values are
                            ' assigned from Object through late-bound conversion, so a type
                            ' mismatch throws instead of being skipped. A new property needs its
                            ' own block here, keyed by the engine's exact name, because dictionary
                            ' lookup is case-sensitive.
                            If props.ContainsKey("Name") Then
                                ' The position comes from the shared name list, so it is the same
                                ' for every group in the reply.
                                idx = CType(props("Name"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    ' The name in the result comes from the engine's value array,
                                    ' not from the name argument. When the reply lists no Name,
                                    ' the DataLog default stays.
                                    newgroup.Name = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("LoggingType") Then
                                idx = CType(props("LoggingType"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.LoggingType = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("LoggingRate") Then
                                idx = CType(props("LoggingRate"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.LoggingRate = newvals(idx)
                                End If
                            End If
                            ' Each flag and its matching tag property are copied in separate
                            ' blocks, so a reply can supply one without the other and the missing
                            ' one keeps its default.
                            If props.ContainsKey("UseTagValueForLoggingRate") Then
                                idx = CType(props("UseTagValueForLoggingRate"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueForLoggingRate = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForLoggingRate") Then
                                idx = CType(props("TagForLoggingRate"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForLoggingRate = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("SnapshotTime") Then
                                idx = CType(props("SnapshotTime"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.SnapshotTime = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("LoggingActive") Then
                                idx = CType(props("LoggingActive"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.LoggingActive = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueToActivateLogging") Then
                                idx = CType(props("UseTagValueToActivateLogging"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueToActivateLogging = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForActivateLogging") Then
                                idx = CType(props("TagForActivateLogging"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForActivateLogging = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForEventDrivenLogging") Then
                                idx = CType(props("TagForEventDrivenLogging"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForEventDrivenLogging = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("EventDrivenDigitalLogType") Then
                                idx = CType(props("EventDrivenDigitalLogType"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.EventDrivenDigitalLogType = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("PerformOPCDeviceRead") Then
                                idx = CType(props("PerformOPCDeviceRead"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.PerformOPCDeviceRead = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueForConfirmation") Then
                                idx = CType(props("UseTagValueForConfirmation"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueForConfirmation = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForConfirmation") Then
                                idx = CType(props("TagForConfirmation"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForConfirmation = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueForErrors") Then
                                idx = CType(props("UseTagValueForErrors"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueForErrors = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForErrors") Then
                                idx = CType(props("TagForErrors"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForErrors = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("ConfirmWithSuccessWhenWrittenToBuffer") Then
                                idx = CType(props("ConfirmWithSuccessWhenWrittenToBuffer"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.ConfirmWithSuccessWhenWrittenToBuffer = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseDateAndTimeField") Then
                                idx = CType(props("UseDateAndTimeField"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseDateAndTimeField = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DateTimeFieldName") Then
                                idx = CType(props("DateTimeFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DateTimeFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DateTimeFieldHighRes") Then
                                idx = CType(props("DateTimeFieldHighRes"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DateTimeFieldHighRes = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("WithTimeZone") Then
                                idx = CType(props("WithTimeZone"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.WithTimeZone = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("LogWithTimeZone") Then
                                idx = CType(props("LogWithTimeZone"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.LogWithTimeZone = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("Date_Format") Then
                                idx = CType(props("Date_Format"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.Date_Format = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("Time_Format") Then
                                idx = CType(props("Time_Format"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.Time_Format = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("IncludeTimeField") Then
                                idx = CType(props("IncludeTimeField"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.IncludeTimeField = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TimeFieldName") Then
                                idx = CType(props("TimeFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TimeFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseMilliSecondFieldName") Then
                                idx = CType(props("UseMilliSecondFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseMilliSecondFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("MilliSecondFieldName") Then
                                idx = CType(props("MilliSecondFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MilliSecondFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseMicroSecondFieldName") Then
                                idx = CType(props("UseMicroSecondFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseMicroSecondFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("MicroSecondFieldName") Then
                                idx = CType(props("MicroSecondFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MicroSecondFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseNanoSecondFieldName") Then
                                idx = CType(props("UseNanoSecondFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseNanoSecondFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("NanoSecondFieldName") Then
                                idx = CType(props("NanoSecondFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.NanoSecondFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DataChangeTagFieldName") Then
                                idx = CType(props("DataChangeTagFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DataChangeTagFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DataChangeValueFieldName") Then
                                idx = CType(props("DataChangeValueFieldName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DataChangeValueFieldName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DataChangeValueDataType") Then
                                idx = CType(props("DataChangeValueDataType"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DataChangeValueDataType = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DataChangeValueTextLength") Then
                                idx = CType(props("DataChangeValueTextLength"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DataChangeValueTextLength = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DataChangeDeadband") Then
                                idx = CType(props("DataChangeDeadband"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DataChangeDeadband = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("IncrementTimeWhenMultipleTagsPerField") Then
                                idx = CType(props("IncrementTimeWhenMultipleTagsPerField"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.IncrementTimeWhenMultipleTagsPerField = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DisableNewTimeStampCheck") Then
                                idx = CType(props("DisableNewTimeStampCheck"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DisableNewTimeStampCheck = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DoNotBufferWhenNullsAreNotAllowedInDatabase") Then
                                idx = CType(props("DoNotBufferWhenNullsAreNotAllowedInDatabase"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DoNotBufferWhenNullsAreNotAllowedInDatabase = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DoNotBufferOnError") Then
                                idx = CType(props("DoNotBufferOnError"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DoNotBufferOnError = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DoNotBufferOnPrimaryIndexFailure") Then
                                idx = CType(props("DoNotBufferOnPrimaryIndexFailure"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DoNotBufferOnPrimaryIndexFailure = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("WriteSingleAfterMultipleWriteFail") Then
                                idx = CType(props("WriteSingleAfterMultipleWriteFail"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.WriteSingleAfterMultipleWriteFail = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("MultipleWriteWithTableLock") Then
                                idx = CType(props("MultipleWriteWithTableLock"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MultipleWriteWithTableLock = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("MultipleWriteWithFireEvents") Then
                                idx = CType(props("MultipleWriteWithFireEvents"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MultipleWriteWithFireEvents = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("BulkCopyBatchSize") Then
                                idx = CType(props("BulkCopyBatchSize"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.BulkCopyBatchSize = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("BulkCopyTimeout") Then
                                idx = CType(props("BulkCopyTimeout"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.BulkCopyTimeout = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("Timeout") Then
                                idx = CType(props("Timeout"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.Timeout = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("NumberOfRetries") Then
                                idx = CType(props("NumberOfRetries"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.NumberOfRetries = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("ReconnectTime") Then
                                idx = CType(props("ReconnectTime"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.ReconnectTime = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("RetryWaitTime") Then
                                idx = CType(props("RetryWaitTime"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.RetryWaitTime = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("MultipleWriteLimit") Then
                                idx = CType(props("MultipleWriteLimit"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MultipleWriteLimit = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TimeStampOffsetHours") Then
                                idx = CType(props("TimeStampOffsetHours"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TimeStampOffsetHours = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("ConvertTimestampsToUTC") Then
                                idx = CType(props("ConvertTimestampsToUTC"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.ConvertTimestampsToUTC = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("ConvertTimestampsToLocalTime") Then
                                idx = CType(props("ConvertTimestampsToLocalTime"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.ConvertTimestampsToLocalTime = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("CreatePrimaryIndexForEventLogging") Then
                                idx = CType(props("CreatePrimaryIndexForEventLogging"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.CreatePrimaryIndexForEventLogging = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("KeepItemsOnScanWhenDisabled") Then
                                idx = CType(props("KeepItemsOnScanWhenDisabled"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.KeepItemsOnScanWhenDisabled = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DisableLoggingInitialValuesOnActive") Then
                                idx = CType(props("DisableLoggingInitialValuesOnActive"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DisableLoggingInitialValuesOnActive = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DisableLoggingNullValues") Then
                                idx = CType(props("DisableLoggingNullValues"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DisableLoggingNullValues = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("CreateOnlyOneRecord") Then
                                idx = CType(props("CreateOnlyOneRecord"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.CreateOnlyOneRecord = newvals(idx)
                                End If
                            End If
                            ' TimeOfDayToLogData is returned as text using TimeSpan.ToString,
                            ' which uses the invariant "c" format. For example, 8 hours 30 minutes
                            ' becomes "08:30:00" and 1 day 2 hours becomes "1.02:00:00".
                            If props.ContainsKey("TimeOfDayToLogData") Then
                                idx = CType(props("TimeOfDayToLogData"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    Dim spn As TimeSpan
                                    ' The runtime type is compared exactly, so only a boxed
                                    ' TimeSpan passes. A string such as "08:30:00" is not parsed;
                                    ' it falls to the zero span and is reported as "00:00:00"
                                    ' rather than failing.
                                    If newvals(idx).GetType Is GetType(TimeSpan) Then
                                        ' Unboxes the stored TimeSpan. The exact type check above
                                        ' ensures this conversion cannot fail.
                                        spn = CType(newvals(idx), TimeSpan)
                                    Else
                                        spn = TimeSpan.FromHours(0)
                                    End If
                                    ' Written back as text, so the result carries a string even
                                    ' though the engine supplied a TimeSpan.
                                    newgroup.TimeOfDayToLogData = spn.ToString
                                End If
                            End If
                            If props.ContainsKey("SetDateAndTimeToPreviousDay") Then
                                idx = CType(props("SetDateAndTimeToPreviousDay"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.SetDateAndTimeToPreviousDay = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("RemoveOldData") Then
                                idx = CType(props("RemoveOldData"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.RemoveOldData = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("RemoveOldDataDays") Then
                                idx = CType(props("RemoveOldDataDays"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.RemoveOldDataDays = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("RemoveOldCSVFiles") Then
                                idx = CType(props("RemoveOldCSVFiles"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.RemoveOldCSVFiles = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("RemoveOldCSVFilesDays") Then
                                idx = CType(props("RemoveOldCSVFilesDays"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.RemoveOldCSVFilesDays = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("LogToDB") Then
                                idx = CType(props("LogToDB"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.LogToDB = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DBProvider") Then
                                idx = CType(props("DBProvider"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DBProvider = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InfluxDBVersion") Then
                                idx = CType(props("InfluxDBVersion"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.InfluxDBVersion = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InfluxDBBucket") Then
                                idx = CType(props("InfluxDBBucket"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.InfluxDBBucket = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InfluxDBOrg") Then
                                idx = CType(props("InfluxDBOrg"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.InfluxDBOrg = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InfluxDBUrl") Then
                                idx = CType(props("InfluxDBUrl"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.InfluxDBUrl = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InfluxDBToken") Then
                                idx = CType(props("InfluxDBToken"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    ' Copied like every other property, so whatever the engine
                                    ' returns for it becomes part of the response body.
                                    newgroup.InfluxDBToken = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("Url") Then
                                idx = CType(props("Url"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.Url = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DBServerName") Then
                                idx = CType(props("DBServerName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DBServerName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueForDBServerName") Then
                                idx = CType(props("UseTagValueForDBServerName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueForDBServerName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForDBServerName") Then
                                idx = CType(props("TagForDBServerName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForDBServerName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("AmazonRegion") Then
                                idx = CType(props("AmazonRegion"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.AmazonRegion = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("MongoDBSrv") Then
                                idx = CType(props("MongoDBSrv"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MongoDBSrv = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("Cluster") Then
                                idx = CType(props("Cluster"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.Cluster = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("AccessKey") Then
                                idx = CType(props("AccessKey"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.AccessKey = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("SecretKey") Then
                                idx = CType(props("SecretKey"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    ' Like the token above, the value is copied into the returned
                                    ' DataLog as the engine delivered it.
                                    newgroup.SecretKey = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("EnableSSL") Then
                                idx = CType(props("EnableSSL"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.EnableSSL = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("SSLCertificate") Then
                                idx = CType(props("SSLCertificate"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.SSLCertificate = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("SSLKey") Then
                                idx = CType(props("SSLKey"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.SSLKey = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("MySQLSSLMode") Then
                                idx = CType(props("MySQLSSLMode"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MySQLSSLMode = newvals(idx)
                                End If
                            End If
                            ' Each port property has its own block, so a reply that lists one port
                            ' leaves all the other port properties at their defaults.
                            If props.ContainsKey("MongoDBPort") Then
                                idx = CType(props("MongoDBPort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MongoDBPort = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("CassandraPort") Then
                                idx = CType(props("CassandraPort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.CassandraPort = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("PostgreSQLPort") Then
                                idx = CType(props("PostgreSQLPort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.PostgreSQLPort = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("SQLServerPort") Then
                                idx = CType(props("SQLServerPort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.SQLServerPort = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("OraclePort") Then
                                idx = CType(props("OraclePort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.OraclePort = newvals(idx)
                                End If
                            End If
                            ' The key is spelled "mySQLPort" with a lowercase m. The lookup is
                            ' case-sensitive, so this spelling has to match the engine's name
                            ' exactly.
                            If props.ContainsKey("mySQLPort") Then
                                idx = CType(props("mySQLPort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.mySQLPort = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("MariaDBPort") Then
                                idx = CType(props("MariaDBPort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.MariaDBPort = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InfluxDBPort") Then
                                idx = CType(props("InfluxDBPort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.InfluxDBPort = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("RedshiftPort") Then
                                idx = CType(props("RedshiftPort"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.RedshiftPort = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InfluxDBIndexedFields") Then
                                idx = CType(props("InfluxDBIndexedFields"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.InfluxDBIndexedFields = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InfluxDBRetentionTime") Then
                                idx = CType(props("InfluxDBRetentionTime"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.InfluxDBRetentionTime = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("OracleUseTNSNamesFile") Then
                                idx = CType(props("OracleUseTNSNamesFile"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.OracleUseTNSNamesFile = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("OracleTNSNamesFolder") Then
                                idx = CType(props("OracleTNSNamesFolder"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.OracleTNSNamesFolder = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DatabaseName") Then
                                idx = CType(props("DatabaseName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DatabaseName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueForDatabaseName") Then
                                idx = CType(props("UseTagValueForDatabaseName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueForDatabaseName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForDatabaseName") Then
                                idx = CType(props("TagForDatabaseName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForDatabaseName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TableName") Then
                                idx = CType(props("TableName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TableName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueForTableName") Then
                                idx = CType(props("UseTagValueForTableName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueForTableName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForTableName") Then
                                idx = CType(props("TagForTableName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForTableName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("CreateAndVerifyTable") Then
                                idx = CType(props("CreateAndVerifyTable"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.CreateAndVerifyTable = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UpdateWithQueryString") Then
                                idx = CType(props("UpdateWithQueryString"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UpdateWithQueryString = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("InsertIfQueryRecordsDoNotExist") Then
                                idx = CType(props("InsertIfQueryRecordsDoNotExist"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.InsertIfQueryRecordsDoNotExist = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("QueryString") Then
                                idx = CType(props("QueryString"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.QueryString = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueForQueryString") Then
                                idx = CType(props("UseTagValueForQueryString"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueForQueryString = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForQueryString") Then
                                idx = CType(props("TagForQueryString"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForQueryString = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("StoredProcedureLogging") Then
                                idx = CType(props("StoredProcedureLogging"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.StoredProcedureLogging = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseWinNTAuthentication") Then
                                idx = CType(props("UseWinNTAuthentication"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseWinNTAuthentication = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DBUserName") Then
                                idx = CType(props("DBUserName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.DBUserName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("DBPassword") Then
                                idx = CType(props("DBPassword"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    ' The value is placed in the response body as the engine
                                    ' supplied it, with no filtering here.
                                    newgroup.DBPassword = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TrustServerCertificate") Then
                                idx = CType(props("TrustServerCertificate"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TrustServerCertificate = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("ConnectTimeout") Then
                                idx = CType(props("ConnectTimeout"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.ConnectTimeout = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseGetAppLock") Then
                                idx = CType(props("UseGetAppLock"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseGetAppLock = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("LogToCSV") Then
                                idx = CType(props("LogToCSV"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.LogToCSV = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("PathForCSVFileName") Then
                                idx = CType(props("PathForCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.PathForCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueToChangePathForCSVFileName") Then
                                idx = CType(props("UseTagValueToChangePathForCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueToChangePathForCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForPathForCSVFileName") Then
                                idx = CType(props("TagForPathForCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForPathForCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("CSVFileName") Then
                                idx = CType(props("CSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.CSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("UseTagValueToChangeCSVFileName") Then
                                idx = CType(props("UseTagValueToChangeCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.UseTagValueToChangeCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("TagForCSVFileName") Then
                                idx = CType(props("TagForCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.TagForCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("AppendYearToCSVFileName") Then
                                idx = CType(props("AppendYearToCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.AppendYearToCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("AppendMonthToCSVFileName") Then
                                idx = CType(props("AppendMonthToCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.AppendMonthToCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("AppendDayToCSVFileName") Then
                                idx = CType(props("AppendDayToCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.AppendDayToCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("AppendDateToCSVFileName") Then
                                idx = CType(props("AppendDateToCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.AppendDateToCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("AppendHourToCSVFileName") Then
                                idx = CType(props("AppendHourToCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.AppendHourToCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("AppendMinuteToCSVFileName") Then
                                idx = CType(props("AppendMinuteToCSVFileName"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.AppendMinuteToCSVFileName = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("CSVFileNameExtension") Then
                                idx = CType(props("CSVFileNameExtension"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.CSVFileNameExtension = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("IncludeCSVHeader") Then
                                idx = CType(props("IncludeCSVHeader"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.IncludeCSVHeader = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("CSVOverwriteFile") Then
                                idx = CType(props("CSVOverwriteFile"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.CSVOverwriteFile = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("LogBooleanTrueAs1") Then
                                idx = CType(props("LogBooleanTrueAs1"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.LogBooleanTrueAs1 = newvals(idx)
                                End If
                            End If
                            If props.ContainsKey("CSVSeparatorCharacter") Then
                                idx = CType(props("CSVSeparatorCharacter"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    newgroup.CSVSeparatorCharacter = newvals(idx)
                                End If
                            End If
                            ' DBFields arrives as one flat array. Element 0 holds a total and
                            ' element 1 the field count n. Then come five blocks of n entries
                            ' each, in this order: field names, tag name arrays, data types, text
                            ' lengths and insert-only flags. With n = 3, names sit at 2-4, tag
                            ' arrays at 5-7, data types at 8-10, text lengths at 11-13 and
                            ' insert-only flags at 14-16. Changing the block order on either side
                            ' shifts every field.
                            If props.ContainsKey("DBFields") Then
                                idx = CType(props("DBFields"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    ' The DBFields value must be an Object array. Any other type
                                    ' throws InvalidCastException before any field is built.
                                    Dim dbfields() As Object = CType(newvals(idx), Object())
                                    Dim fields_total As Int32 = CType(dbfields(0), Int32)
                                    ' The array needs at least 2 + 5 × count elements. A count of
                                    ' 3 needs 17, and a shorter array throws
                                    ' IndexOutOfRangeException partway through the fields.
                                    Dim fields_count As Int32 = CType(dbfields(1), Int32)
                                    ' Built fresh for each group, so fields from one group never
                                    ' mix into another.
                                    Dim l As New List(Of DataLogField)
                                    ' The loop is bounded by the count in element 1. With a count
                                    ' of 0 the group gets an empty DBFields list, not Nothing.
                                    For d As Int32 = 0 To fields_count - 1
                                        Dim newfield As New DataLogField
                                        ' The name block starts right after the two header
                                        ' elements, so field d reads position 2 + d.
                                        newfield.FieldName = CType(dbfields(2 + d), String)
                                        ' Each entry in the tag block must be a String array or
                                        ' Nothing. Any other type throws InvalidCastException.
                                        Dim tagnames() As String = CType(dbfields(2 + fields_count + d), String())
                                        ' A field with no tag array gets an empty array rather
                                        ' than Nothing, so TagNames can be enumerated without a
                                        ' null check.
                                        If tagnames Is Nothing Then
                                            ' Array.Empty returns a shared zero-length array. It
                                            ' stands in for a missing tag list.
                                            newfield.TagNames = Array.Empty(Of String)()
                                        Else
                                            newfield.TagNames = tagnames
                                        End If
                                        ' These three entries are assigned from Object without an
                                        ' explicit conversion, so they rely on late-bound
                                        ' conversion. A value of an incompatible type throws
                                        ' InvalidCastException here and ends the whole request.
                                        newfield.DataType = dbfields(2 + fields_count * 2 + d)
                                        ' With 3 fields, field d = 1 reads its text length at 2 +
                                        ' 3 × 3 + 1 = 12, inside the block at positions 11 to 13.
                                        newfield.TextLength = dbfields(2 + fields_count * 3 + d)
                                        ' Worked index: with 3 fields, field d = 1 reads its
                                        ' insert-only flag at 2 + 3 * 4 + 1 = 15.
                                        newfield.InsertOnly = dbfields(2 + fields_count * 4 + d)
                                        ' Fields are added in the order of the name block, so the
                                        ' list order matches the engine's.
                                        l.Add(newfield)
                                    Next
                                    ' Assigned only when the engine supplied DBFields. Otherwise
                                    ' one of the two outcomes below applies.
                                    newgroup.DBFields = l
                                ElseIf name = "return_defaults" Then
                                    ' Reached when the engine supplied no DBFields value and the
                                    ' requested name is exactly "return_defaults". The group is
                                    ' then given a single example field instead of keeping the
                                    ' DataLog default.
                                    Dim l As New List(Of DataLogField)
                                    Dim newfield As New DataLogField
                                    newfield.FieldName = "Example_FieldName"
                                    newfield.TagNames = {"Example_TagName.Value"}
                                    newfield.DataType = "Double"
                                    newfield.TextLength = 100
                                    newfield.InsertOnly = False
                                    l.Add(newfield)
                                    ' For any other name, a Nothing DBFields value leaves the
                                    ' DataLog default untouched.
                                    newgroup.DBFields = l
                                End If
                            End If
                            ' Tag/alias pairs arrive flattened into one string array that
                            ' alternates tag name and alias. For example, {"T1", "A1", "T2", "A2",
                            ' "T3", "A3"} has six entries and yields three pairs.
                            If props.ContainsKey("DataChangeTagsWithAlias") Then
                                idx = CType(props("DataChangeTagsWithAlias"), Int32)
                                If newvals(idx) IsNot Nothing Then
                                    ' The value must be a String array. Any other type throws
                                    ' InvalidCastException.
                                    Dim tagnames() As String = CType(newvals(idx), String())
                                    ' In Visual Basic "/" is floating-point division, so the
                                    ' length is halved as a Double and converted back to Int32.
                                    ' Six entries give 6 / 2 = 3.0, which becomes 3 pairs.
                                    Dim pairs_count As Int32 = CType(tagnames.GetLength(0) / 2, Int32)
                                    Dim l As New List(Of DataLogTagAlias)
                                    ' The "/" result is rounded to even when cast, so the array is
                                    ' expected to hold an even count. Five entries give 2.5, which
                                    ' becomes 2 pairs, and seven give 3.5, which becomes 4, and
                                    ' the fourth pair then reads past the end and throws.
                                    For d As Int32 = 0 To pairs_count - 1
                                        Dim newitem As New DataLogTagAlias
                                        ' Even positions hold tag names, so pair d reads index 2 ×
                                        ' d.
                                        newitem.TagName = tagnames(d * 2)
                                        ' Odd positions hold aliases, so pair d reads index 2 × d
                                        ' + 1.
                                        newitem.AliasName = tagnames(d * 2 + 1)
                                        l.Add(newitem)
                                    Next
                                    ' The engine key DataChangeTagsWithAlias is mapped onto
                                    ' Narrow_Tags.
                                    newgroup.Narrow_Tags = l
                                ElseIf name = "return_defaults" Then
                                    ' Follows the DBFields rule: with no engine value and the name
                                    ' "return_defaults", one example pair is supplied.
                                    Dim l As New List(Of DataLogTagAlias)
                                    Dim newitem As New DataLogTagAlias
                                    newitem.TagName = "Example_TagName.Value"
                                    newitem.AliasName = "Example_AliasName"
                                    l.Add(newitem)
                                    newgroup.Narrow_Tags = l
                                End If
                            End If
                            ' The group is added only after every block has run, so a group that
                            ' throws in any block is never partly added.
                            data_groups.Add(newgroup)
                        End If
                    Next
                    ' With GetAllGroups the caller gets a JSON array of groups; otherwise it gets
                    ' the single requested group as one object.
                    If GetAllGroups Then
                        ' Sent even when the list is empty, so asking for all groups never
                        ' produces 404 here. The caller gets an empty JSON array with HTTP 200.
                        Return New ObjectResult(data_groups)
                    ElseIf data_groups.Count = 0 Then
                        ' Only a single-group request reaches this branch. When its one entry did
                        ' not report "Success", there is nothing to return, and the answer is a
                        ' bare 404.
                        Return New NotFoundResult()
                    Else
                        ' In single mode the values array holds one entry, so the list has at most
                        ' one group, and it is sent as an object rather than an array.
                        Return New ObjectResult(data_groups(0))
                    End If
                Else
                    ' A failed lookup is handed to MapEngineError. When that returns Nothing, the
                    ' engine text is raised as a plain Exception with the message unchanged.
                    Dim response_message As String = response(1)
                    ' Called with the engine text and True. Its return value decides whether a
                    ' mapped result or an exception ends the request.
                    Dim error_response As IActionResult = MapEngineError(response_message, True)
                    If error_response IsNot Nothing Then
                        Return error_response
                    Else
                        ' The engine text becomes the exception message unchanged. No Response
                        ' body is produced on this path.
                        Throw New Exception(response_message)
                    End If
                End If
            End If
        End Function

    End Class
End Namespace
