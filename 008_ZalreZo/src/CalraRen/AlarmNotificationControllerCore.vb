' Handles alarm notification group requests from REST endpoints and maps the server's string-array
' replies onto ASP.NET Core results. Create, update and delete send a group's data either to
' OASAlarmNotification on the local node or, when a network node or ldc is named, through
' RESTServiceModule.GetLDCData. The write methods send parameters as the name and value arrays
' from GetNamesAndValues. GetGroupProperties goes the other way, rebuilding AlarmNotification
' objects from column names and row values. The CSV methods move whole files of lines in either
' direction. All methods are Shared and keep no state, and a Nothing server reply surfaces as
' RESTNetworkException.
Imports System.IO
Imports System.Text
Imports Microsoft.AspNetCore.Mvc
Imports OASBaseLibrary

Namespace CalraRen
    ''' <summary>
    ''' Shared helpers behind the alarm notification REST endpoints. Each call runs locally when
    ''' both networknode and ldc are blank. If either is set, it goes through
    ''' RESTServiceModule.GetLDCData, which is given the session's encrypted password but not its
    ''' user name. Server replies are arrays whose first entry is "Success" or an error status, with
    ''' an error text in the second entry. Error texts containing "Invalid Security Access" are
    ''' turned into 401.
    ''' </summary>
    Public Class AlarmNotificationControllerCore
        ''' <summary>
        ''' Adds each group, then sets its parameters. It returns "CREATE COMPLETE" only when every
        ''' group succeeded; otherwise it returns ERROR with one message per failure. The batch is
        ''' not rolled back: groups handled before a failure stay created. A Nothing reply throws
        ''' part way through the loop.
        ''' </summary>
        Public Shared Function CreateGroups(session As WebRESTSession, groups As List(Of Messages.AlarmNotification), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            ' Failure texts gathered across the whole loop; whether it is empty is all that
            ' decides between the OK and ERROR replies at the end. Each server failure is stored
            ' as the group name, a space, and the second reply entry. Example: a group Tank1 whose
            ' add reply is {status, "text"} is recorded as "Tank1 text". Unnamed groups add a
            ' fixed sentence instead, so entries in this list don't all share one form.
            Dim messages As New List(Of String)

            ' An empty list is rejected before any server call.
            If groups.Count < 1 Then
                Dim response As New Messages.Response()
                response.status = "ERROR"
                response.messages = New List(Of String) From {"NO GROUPS DEFINED"}
                ' ObjectResult is given no StatusCode, so ASP.NET Core sends this ERROR body with
                ' HTTP 200 and the rejection shows only in the status field. The same holds for
                ' every ERROR body in this class that is returned through a plain ObjectResult,
                ' including the batch, single, delete and import failure replies.
                Return New ObjectResult(response)
            End If

            ' Groups are handled strictly in list order, one at a time. A group's add call, and
            ' its parameter call when the add succeeded, both finish before the next group starts.
            ' A later group in the same batch therefore meets the server state left by every
            ' earlier group, including groups that were added but whose parameters failed.
            For Each group As Messages.AlarmNotification In groups
                ' Declared inside the loop and reused within one iteration: it first holds the add
                ' reply and then, only if the add reported Success, the parameter reply. Nothing
                ' from one group's reply carries over into the next iteration.
                Dim result As String()
                ' The parameters are read before the name check, so a group without a name is
                ' still asked for them, but they are not used.
                Dim nameandvalues As Object() = group.GetNamesAndValues()
                ' GetNamesAndValues is read through its first two entries: the parameter names as
                ' a String array and the matching values as an Object array. DirectCast needs
                ' exactly those runtime array types, so any other type throws InvalidCastException
                ' here, before this group reaches the server, and that exception also ends the
                ' whole batch.
                Dim namescol As String() = DirectCast(nameandvalues(0), String())
                Dim valuescol As Object() = DirectCast(nameandvalues(1), Object())
                ' Only a Nothing name is rejected here. An empty or whitespace name is still
                ' passed to the add call.
                If Not (group.Name Is Nothing) Then
                    ' Copied once so that the add call, the parameter call and both failure
                    ' messages all use the same name string for this group.
                    Dim name As String = group.Name
                    ' Both the add and the parameter call below use the same local/remote choice,
                    ' so a group is never added on one node and configured on another.
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ' Local path: the session's user name and encrypted password go straight
                        ' to OASAlarmNotification, and the outcome of its access check is read
                        ' from the reply text. That is what the "Invalid Security Access" scan
                        ' after the loop depends on. The two False arguments are passed the same
                        ' way on every local add.
                        result = OASAlarmNotification.SecureAddAlarmNotification(session.Username, session.CryptPassword, name, False, False)
                    Else
                        ' DirectCast passes Nothing through unchanged, so a missing remote reply
                        ' reaches the Nothing check below rather than failing here.
                        result = DirectCast(RESTServiceModule.GetLDCData("SecureAddAlarmNotification", {1, "", session.CryptPassword, name}, networknode, ldc), String())
                    End If

                    ' A missing reply is treated as a transport failure and aborts the whole
                    ' batch. It is not recorded as a per-group message.
                    If result Is Nothing Then
                        ' The throw leaves the method at once. The messages gathered so far are
                        ' never returned, and groups earlier in the list that were already
                        ' created, with or without parameters, stay on the server as they are.
                        Throw New RESTNetworkException
                    End If

                    ' Any first entry other than "Success" counts as a failure, and result(1) is
                    ' then read for the text, so a failing reply must carry at least two entries.
                    If result(0) <> "Success" Then
                        ' When the add fails, the parameter step is skipped for this group, so no
                        ' parameters are written for a group that wasn't created.
                        messages.Add($"{name} {result(1)}")
                    Else
                        'set properties
                        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                            ' The parameters are set only after the add has reported Success,
                            ' since they are applied to the group by name.
                            result = OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values(session.Username, session.CryptPassword, namescol, valuescol, name, 2, False, False)
                        Else
                            ' The array literal builds an Object array of six entries in which
                            ' namescol and valuescol each sit as one nested array, so the remote
                            ' side receives them whole rather than spread into separate arguments.
                            ' The session password travels as the third entry, the same position
                            ' it takes in the remote add call.
                            result = DirectCast(RESTServiceModule.GetLDCData("SecureSetAlarmNotification_Parameter_Values", {1, "", session.CryptPassword, namescol, valuescol, name}, networknode, ldc), String())
                        End If

                        ' Checked again because result now holds the parameter reply. A throw here
                        ' ends the batch while this group already exists on the server with only
                        ' the add applied.
                        If result Is Nothing Then
                            Throw New RESTNetworkException
                        End If

                        ' A group that was added but whose parameters failed stays on the server
                        ' with default settings. Only a message is recorded.
                        If result(0) <> "Success" Then
                            ' Same "name text" form as an add failure, so the recorded entry alone
                            ' doesn't say which of the two steps failed; only the server text can
                            ' tell them apart.
                            messages.Add($"{name} {result(1)}")
                        End If
                    End If

                Else
                    ' The rest of the batch continues; the missing name is reported among the
                    ' messages.
                    messages.Add("Create group failed, name was not specified.")
                    Continue For
                End If

            Next group

            ' Built as the success reply first and overwritten below only when any message was
            ' recorded, so the success path needs no separate branch.
            Dim response2 As New Messages.Response()
            response2.status = "OK"
            response2.messages = New List(Of String) From {"CREATE COMPLETE"}

            ' Status OK and "CREATE COMPLETE" are kept only when no message of any kind was
            ' recorded.
            If messages.Count > 0 Then
                ' Only "Invalid Security Access" gets a special status code in the batch create.
                ' Unlike UpdateGroups, no text maps to 404, so every other create failure ends up
                ' in the ERROR list together with its group name.
                For Each item In messages
                    ' One access-denied message anywhere in the batch turns the whole reply into
                    ' 401 and discards the other messages. This holds even if other groups were
                    ' created.
                    If item.Contains("Invalid Security Access") Then
                        ' UnauthorizedResult carries no body, so a caller getting 401 learns
                        ' neither which group hit the access error nor how many groups were
                        ' created before it.
                        Return New UnauthorizedResult()
                    End If
                Next
                ' Example: a batch of A, B and C where only B's add fails returns ERROR with the
                ' single message "B text". A and C were created and configured, but the reply does
                ' not name them, so a client only learns about successes by their absence from the
                ' list.
                response2.status = "ERROR"
                response2.messages = messages
            End If
            ' OK and ERROR bodies both leave through ObjectResult without a StatusCode, so they
            ' share HTTP 200 and differ only in the body's status and messages.
            Return New ObjectResult(response2)
        End Function

        ''' <summary>
        ''' Creates one group and then sets its parameters. The name argument, when given, takes
        ''' precedence over group.Name. An access-denied error gives 401. Other errors return ERROR
        ''' with the server text, and there is no 404 case for create.
        ''' </summary>
        Public Shared Function CreateGroup(session As WebRESTSession, name As String, group As Messages.AlarmNotification, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            ' Holds the add reply and, once the add succeeds, is overwritten by the parameter
            ' reply. The final check further down therefore always sees the reply of the last step
            ' that actually ran, which is why one check can report either step.
            Dim result As String()
            ' The one name used for both the add and the parameter call, so both act on the same
            ' group even when the route name and the body name differ.
            Dim groupName As String
            ' A missing body is rejected before any server call.
            If group Is Nothing Then
                ' Built separately from response2, which only exists on the path where a group
                ' body was supplied.
                Dim response As New Messages.Response()
                response.status = "ERROR"
                response.messages = New List(Of String) From {"GROUP NOT DEFINED"}
                Return New ObjectResult(response)
            Else
                ' When no route name is given, the body's Name is used as it is, including
                ' Nothing.
                If name Is Nothing Then
                    ' A Nothing body name with no route name is not rejected here, unlike in the
                    ' batch form; it is passed to the add call as it is, and the server's reply
                    ' decides the outcome.
                    groupName = group.Name
                Else
                    groupName = name
                    ' The route name is written back onto the group before GetNamesAndValues runs.
                    ' That way the Name entry sent with the parameters matches the group that was
                    ' just added, not a different name from the body.
                    group.Name = name
                End If

                ' Same local-or-remote rule as in CreateGroups, evaluated again for the parameter
                ' call below. Both checks give the same answer because networknode and ldc are not
                ' changed in between, so the add and the parameter call go to one node.
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    result = OASAlarmNotification.SecureAddAlarmNotification(session.Username, session.CryptPassword, groupName, False, False)
                Else
                    ' The remote add uses the same four-entry argument array as the batch form,
                    ' with groupName in the last position and no user name.
                    result = DirectCast(RESTServiceModule.GetLDCData("SecureAddAlarmNotification", {1, "", session.CryptPassword, groupName}, networknode, ldc), String())
                End If

                ' This check covers the add reply. The parameter reply is checked further down,
                ' after result has been reused for it.
                If result Is Nothing Then
                    Throw New RESTNetworkException
                End If

                'set properties
                If result(0) = "Success" Then
                    ' Unlike CreateGroups, the parameters are read only after the add succeeded,
                    ' so GetNamesAndValues is never called when the add fails. By now group.Name
                    ' already equals groupName whenever a route name was given, so the arrays
                    ' describe the group that was just added.
                    Dim nameandvalues As Object() = group.GetNamesAndValues()
                    Dim namescol As String() = DirectCast(nameandvalues(0), String())
                    ' When the add failed, this block is skipped and result keeps the add reply,
                    ' which the shared check below then reports as the failure.
                    Dim valuescol As Object() = DirectCast(nameandvalues(1), Object())
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ' The 2 and the two False arguments are passed exactly as in CreateGroups,
                        ' UpdateGroups and UpdateGroup, so every parameter write in this class
                        ' uses the same call shape.
                        result = OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values(session.Username, session.CryptPassword, namescol, valuescol, groupName, 2, False, False)
                    Else
                        result = DirectCast(RESTServiceModule.GetLDCData("SecureSetAlarmNotification_Parameter_Values", {1, "", session.CryptPassword, namescol, valuescol, groupName}, networknode, ldc), String())
                    End If

                End If

                ' Success reply prepared up front; only the failure branches below replace its
                ' status or its messages.
                Dim response2 As New Messages.Response()
                response2.status = "OK"
                response2.messages = New List(Of String) From {"CREATE COMPLETE"}
                ' result now holds either the failed add reply or the parameter reply, so a single
                ' check covers both steps.
                If result Is Nothing Then
                    ' Only the parameter reply can be Nothing here, because a Nothing add reply
                    ' already threw above. When it happens, the group exists on the server but its
                    ' parameters were not confirmed.
                    Throw New RESTNetworkException
                ElseIf result(0) <> "Success" Then
                    ' result(1) is the server's text for whichever step failed. Example: an add
                    ' that fails with {status, "text"} returns ERROR with messages {"text"};
                    ' unlike the batch form, the group name is not put in front of the text.
                    Dim errmsg As String = result(1)
                    ' An access-denied text gives 401 with no body. Any other failure keeps the
                    ' server's text as the only message.
                    If errmsg.Contains("Invalid Security Access") Then
                        ' UnauthorizedResult has no body, so in this case the server text is
                        ' dropped entirely.
                        Return New UnauthorizedResult()
                    Else
                        response2.status = "ERROR"
                        response2.messages = New List(Of String) From {errmsg}
                    End If
                End If
                Return New ObjectResult(response2)
            End If
        End Function

        ''' <summary>
        ''' Sets parameters on existing groups only; no group is added. Groups updated before a
        ''' failure stay changed. A Nothing reply throws part way through the loop.
        ''' </summary>
        Public Shared Function UpdateGroups(session As WebRESTSession, groups As List(Of Messages.AlarmNotification), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            ' One "name text" entry per failed group plus a fixed sentence for each unnamed group.
            ' After the loop the first entry containing a trigger phrase turns the whole reply
            ' into 401 or 404.
            Dim messages As New List(Of String)

            ' An empty list is rejected before any server call.
            If groups.Count < 1 Then
                Dim response As New Messages.Response()
                response.status = "ERROR"
                response.messages = New List(Of String) From {"NO GROUPS DEFINED"}
                Return New ObjectResult(response)
            End If

            ' Groups are updated one at a time in list order, each with a single parameter call
            ' and no add step.
            For Each group As Messages.AlarmNotification In groups
                ' A group without a name is reported and skipped before its parameters are read.
                If group.Name Is Nothing Then
                    ' This fixed text contains neither "Invalid Security Access" nor "does not
                    ' exist", so unnamed groups on their own produce an ERROR body, never a 401 or
                    ' 404.
                    messages.Add("Update group failed, name was not specified.")
                    Continue For
                End If
                ' This method never rewrites group.Name, so the name sent inside the parameter
                ' arrays is the body's own name, the same string passed separately as name.
                Dim nameandvalues As Object() = group.GetNamesAndValues()
                Dim namescol As String() = DirectCast(nameandvalues(0), String())
                Dim valuescol As Object() = DirectCast(nameandvalues(1), Object())
                Dim name As String = group.Name
                Dim result As String()
                'set properties
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' Updating a group that isn't on the server fails with a "does not exist"
                    ' text. That text is what gets mapped to 404 below.
                    result = OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values(session.Username, session.CryptPassword, namescol, valuescol, name, 2, False, False)
                Else
                    ' The remote update sends the same six-entry argument array as the parameter
                    ' call in CreateGroups, with the two arrays nested whole.
                    result = DirectCast(RESTServiceModule.GetLDCData("SecureSetAlarmNotification_Parameter_Values", {1, "", session.CryptPassword, namescol, valuescol, name}, networknode, ldc), String())
                End If

                ' A missing reply aborts the rest of the batch, and groups already updated are
                ' left as they are.
                If result Is Nothing Then
                    Throw New RESTNetworkException
                End If

                If result(0) <> "Success" Then
                    ' Example: updating a group X whose reply text is "Group does not exist"
                    ' records "X Group does not exist". That entry later turns the whole reply
                    ' into 404 unless an access-denied entry comes before it.
                    messages.Add($"{name} {result(1)}")
                End If

            Next group

            ' "UPDATE COMPLETE" stands only when no group produced a message.
            Dim response2 As New Messages.Response()
            response2.status = "OK"
            response2.messages = New List(Of String) From {"UPDATE COMPLETE"}

            If messages.Count > 0 Then
                ' Messages are checked in order and the first match decides. An access-denied
                ' message yields 401 and a "does not exist" message yields 404. Whichever comes
                ' first in the list wins, and all other messages are discarded.
                For Each item In messages
                    ' String.Contains compares ordinally and case-sensitively, so only these exact
                    ' spellings trigger the special codes; a text with "Does Not Exist" in
                    ' capitals would fall through to the ERROR list.
                    If item.Contains("Invalid Security Access") Then
                        Return New UnauthorizedResult()
                    ElseIf item.Contains("does not exist") Then
                        ' NotFoundResult carries no body either. Example: messages {"A does not
                        ' exist", "B Invalid Security Access"} return 404, while the same two
                        ' entries in the opposite order return 401.
                        Return New NotFoundResult()
                    End If
                Next
                ' Reached only when no message matched the 401 or 404 texts. All failure texts are
                ' then returned together.
                response2.status = "ERROR"
                ' Example: two unnamed groups followed by one server failure give ERROR with three
                ' messages, in the order the groups appeared in the request.
                response2.messages = messages
            End If
            Return New ObjectResult(response2)
        End Function

        ''' <summary>
        ''' Sets parameters on one existing group. The name argument, when given, takes precedence
        ''' over group.Name. The result maps to 401 for access denied, 404 for "does not exist", and
        ''' ERROR with the server text otherwise.
        ''' </summary>
        Public Shared Function UpdateGroup(session As WebRESTSession, name As String, group As Messages.AlarmNotification, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            ' Holds the single parameter reply; unlike CreateGroup there is no add step, so a
            ' missing group shows up only as a server error text.
            Dim result As String()
            Dim groupName As String
            ' A missing body is rejected before any server call.
            If group Is Nothing Then
                Dim response As New Messages.Response()
                response.status = "ERROR"
                response.messages = New List(Of String) From {"GROUP NOT DEFINED"}
                Return New ObjectResult(response)
            Else
                If name Is Nothing Then
                    ' A Nothing body name with no route name is passed on as Nothing; nothing here
                    ' rejects it before the server call, and the server's reply decides the
                    ' result.
                    groupName = group.Name
                Else
                    groupName = name
                    ' The name is written back before GetNamesAndValues below, so the Name
                    ' parameter sent to the server matches the group being updated.
                    group.Name = name
                End If
                Dim nameandvalues As Object() = group.GetNamesAndValues()
                Dim namescol As String() = DirectCast(nameandvalues(0), String())
                Dim valuescol As Object() = DirectCast(nameandvalues(1), Object())

                'set properties
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' The update targets groupName only. The reply is what reports whether a group
                    ' with that name exists, which the "does not exist" check below turns into
                    ' 404.
                    result = OASAlarmNotification.SecureSetAlarmNotification_Parameter_Values(session.Username, session.CryptPassword, namescol, valuescol, groupName, 2, False, False)
                Else
                    result = DirectCast(RESTServiceModule.GetLDCData("SecureSetAlarmNotification_Parameter_Values", {1, "", session.CryptPassword, namescol, valuescol, groupName}, networknode, ldc), String())
                End If

                Dim response2 As New Messages.Response()
                response2.status = "OK"
                response2.messages = New List(Of String) From {"UPDATE COMPLETE"}
                ' Checked after the success body is built; a Nothing reply throws, so that
                ' prepared body is never sent.
                If result Is Nothing Then
                    Throw New RESTNetworkException
                ElseIf result(0) <> "Success" Then
                    Dim errmsg As String = result(1)
                    If errmsg.Contains("Invalid Security Access") Then
                        ' UnauthorizedResult carries no body, so the server text is dropped for
                        ' access errors, as in the other single-group methods.
                        Return New UnauthorizedResult()
                    ElseIf errmsg.Contains("does not exist") Then
                        ' A missing group gives 404 only when the server text contains lower-case
                        ' "does not exist", the same phrase UpdateGroups looks for; any other
                        ' spelling ends in the ERROR branch.
                        Return New NotFoundResult()
                    Else
                        response2.status = "ERROR"
                        response2.messages = New List(Of String) From {errmsg}
                    End If
                End If
                Return New ObjectResult(response2)
            End If
        End Function

        ''' <summary>
        ''' Removes one group by name. 401 is returned for access denied. A "Cannot Delete Alarm
        ''' Notification Group" error becomes 404. Any other error returns ERROR with the server
        ''' text.
        ''' </summary>
        Public Shared Function DeleteGroup(session As WebRESTSession, name As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            ' name itself is not checked; Nothing or a blank string is sent to the server as it
            ' is, and the reply decides the outcome.
            Dim groupname As String = name
            Dim result As String()
            ' Same routing rule as the other methods: remote only when networknode or ldc holds
            ' non-blank text.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                result = OASAlarmNotification.SecureRemoveAlarmNotification(session.Username, session.CryptPassword, groupname, False)
            Else
                ' The remote call receives the same name as the local one, through the parameter
                ' rather than the local copy.
                result = DirectCast(RESTServiceModule.GetLDCData("SecureRemoveAlarmNotification", {1, "", session.CryptPassword, name}, networknode, ldc), String())
            End If

            Dim response2 As New Messages.Response()
            response2.status = "OK"
            response2.messages = New List(Of String) From {"DELETE COMPLETE"}
            ' A missing reply is treated as a transport failure, not as a missing group.
            If result Is Nothing Then
                Throw New RESTNetworkException
            ElseIf result(0) <> "Success" Then
                Dim errmsg As String = result(1)
                If errmsg.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                ElseIf errmsg.Contains("Cannot Delete Alarm Notification Group") Then
                    ' Matching is on this exact phrase, ordinal and case-sensitive, and it is the
                    ' only text mapped to 404 for a delete. Every other delete failure, whatever
                    ' its cause, goes to the ERROR branch with the server text.
                    Return New NotFoundResult()
                Else
                    response2.status = "ERROR"
                    response2.messages = New List(Of String) From {errmsg}
                End If
            End If
            ' "DELETE COMPLETE" is returned only when the reply's first entry was "Success"; every
            ' failure has replaced it or returned earlier.
            Return New ObjectResult(response2)
        End Function

        ''' <summary>
        ''' Reads one group, or all groups when GetAllGroups is set, and maps each returned column
        ''' onto an AlarmNotification by name. With GetAllGroups it returns a list; otherwise it
        ''' returns the first group read. It takes a user name and encrypted password directly
        ''' instead of a session.
        ''' </summary>
        Public Shared Function GetGroupProperties(un As String,
            cryptpassword As String,
            GetAllGroups As Boolean,
            name As String,
            networknode As String,
            ldc As String) As IActionResult
            ' The raw reply: data(0) is the status, data(1) holds either the column names or the
            ' error text, and on success data(2) holds the row payload.
            Dim data As Object()
            ' Collects one AlarmNotification per row whose own status is Success. It becomes the
            ' whole reply for an all-groups read and supplies only its first entry otherwise.
            Dim groups As New List(Of Messages.AlarmNotification)
            ' Holds the current row as {row status, values}; declared outside the loop and
            ' reassigned for each row.
            Dim rowdata As Object()

            ' In Visual Basic a Nothing string compares equal to "", so a missing user name also
            ' gets 401 here, before any server call.
            If un = "" Then
                ' This 401 applies on the remote path as well, even though un is not part of the
                ' remote argument list.
                Return New UnauthorizedResult
            End If

            ' Routing as in the other methods, but the credentials come from the arguments instead
            ' of a session, so a caller can read groups without a WebRESTSession.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' The final GetAllGroups argument is what selects one group or every group; the
                ' other numeric and Boolean arguments are passed unchanged on every local read.
                data = OASAlarmNotification.SecureGetAlarmNotificationProperties(un, cryptpassword, name, 1, False, 1, GetAllGroups)
            Else
                ' The remote argument list carries the password, name and GetAllGroups flag. The
                ' user name is not passed.
                data = RESTServiceModule.GetLDCData("SecureGetAlarmNotificationProperties", {1, "", cryptpassword, name, 1, GetAllGroups}, networknode, ldc)
            End If

            ' An empty reply, or one shorter than a status plus a payload, is treated as a
            ' transport failure rather than as "not found".
            If data Is Nothing OrElse data.Length < 2 Then
                Throw New RESTNetworkException
            ElseIf CStr(data(0)) = "Success" Then

                ' data(1) holds the column names shared by every row, so the name-to-position map
                ' is built once and reused for all groups.
                Dim namescol As String() = DirectCast(data(1), String())
                ' Holds the rows to walk, filled from data(2) in one of two shapes depending on
                ' GetAllGroups, so the loop below sees a list of rows either way.
                Dim valuescol As Object()
                If GetAllGroups Then
                    ' For an all-groups read, data(2) must already be an Object array of rows;
                    ' DirectCast throws InvalidCastException for any other runtime type, such as a
                    ' String array.
                    valuescol = DirectCast(data(2), Object())
                Else
                    ' For a single group the server returns one row rather than an array of rows.
                    ' It is wrapped so that the same loop below handles both shapes.
                    valuescol = {data(2)}
                End If
                ' Despite its name this holds a column position and is reassigned before each
                ' property read. Example: with Name at position 0 and MinPriority at 3, it is 0
                ' while Name is read and 3 while MinPriority is read.
                Dim rowCount As Integer
                ' The Dictionary uses the default ordinal, case-sensitive string comparer, so a
                ' column only fills a property when its spelling and case match the key exactly.
                ' Example: a column sent as "emailssl" would not match "EMailSSL", and that
                ' property would keep its default.
                Dim names As New Dictionary(Of String, Object)
                ' GetLength(0) on a one-dimensional array equals its Length, so each column name
                ' is visited once, in server order.
                For i = 0 To namescol.GetLength(0) - 1
                    ' Each non-empty column name is mapped to its first position. Empty names and
                    ' later duplicates are skipped, so a repeated column can't make Add throw.
                    ' Example: {"Name", "", "Name", "MinPriority"} gives Name→0 and MinPriority→3.
                    If namescol(i) <> "" AndAlso Not names.ContainsKey(namescol(i)) Then
                        ' The position is boxed because the dictionary's value type is Object;
                        ' each read below converts it back to an Integer.
                        names.Add(namescol(i), i)
                    End If
                Next

                ' Each element arrives as Object, and assigning it to rowdata converts it to an
                ' Object array at run time, so a row of any other type throws InvalidCastException
                ' and ends the whole read.
                For Each row In valuescol
                    ' Each row is expected to be {status, values}, with values in the same order
                    ' as the column names.
                    rowdata = row
                    ' Each row carries its own status, and rows whose status isn't "Success" are
                    ' skipped without any message. The list can therefore hold fewer groups than
                    ' the server reported.
                    If CStr(rowdata(0)) = "Success" Then
                        ' rowdata(1) is converted to an Object array implicitly. Every position
                        ' taken from names must be below values.Length, so a row with fewer values
                        ' than there are column names throws IndexOutOfRangeException at the first
                        ' column past its end.
                        Dim values As Object() = rowdata(1)
                        ' Every property below follows the same rule: it is set only when the
                        ' server sent that column and its value is not Nothing. Anything else
                        ' keeps the AlarmNotification default, so older servers with fewer columns
                        ' still load.
                        Dim group As New Messages.AlarmNotification
                        ' Each block looks up its own column by name, so the server may send
                        ' columns in any order and the blocks below could be reordered without
                        ' changing the result.
                        If names.ContainsKey("Name") Then
                            ' names stores positions as Object; this assignment converts the boxed
                            ' position back to an Integer index.
                            rowCount = names("Name")
                            ' A Nothing value leaves the property's default in place, so this read
                            ' can never set a property to Nothing, even if the server stored it
                            ' that way.
                            If Not values(rowCount) Is Nothing Then
                                ' Values are assigned through late-bound conversion. A value that
                                ' can't be converted to the property's type throws here and fails
                                ' the whole read.
                                group.Name = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("NotificationActive") Then
                            rowCount = names("NotificationActive")
                            If Not values(rowCount) Is Nothing Then
                                ' From here on every block is independent: a missing or Nothing
                                ' column affects only its own property, and no block reads a value
                                ' set by another.
                                group.NotificationActive = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueToActivateNotification") Then
                            rowCount = names("UseTagValueToActivateNotification")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueToActivateNotification = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForActivateNotification") Then
                            rowCount = names("TagForActivateNotification")
                            If Not values(rowCount) Is Nothing Then
                                ' The tag name is read as its own column whatever
                                ' UseTagValueToActivateNotification held, so the tag can come back
                                ' even when the flag would not use it.
                                group.TagForActivateNotification = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeActiveAlarm") Then
                            rowCount = names("IncludeActiveAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeActiveAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeNotActiveAlarm") Then
                            rowCount = names("IncludeNotActiveAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeNotActiveAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeActiveAckedAlarm") Then
                            rowCount = names("IncludeActiveAckedAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeActiveAckedAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeNotActiveAckedAlarm") Then
                            rowCount = names("IncludeNotActiveAckedAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeNotActiveAckedAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeSystemAlarm") Then
                            rowCount = names("IncludeSystemAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeSystemAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeOPCAlarm") Then
                            rowCount = names("IncludeOPCAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeOPCAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeTagClientAlarm") Then
                            rowCount = names("IncludeTagClientAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeTagClientAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeHighHighAlarm") Then
                            rowCount = names("IncludeHighHighAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeHighHighAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeHighAlarm") Then
                            rowCount = names("IncludeHighAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeHighAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeLowAlarm") Then
                            rowCount = names("IncludeLowAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeLowAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeLowLowAlarm") Then
                            rowCount = names("IncludeLowLowAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeLowLowAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeDigitalAlarm") Then
                            rowCount = names("IncludeDigitalAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeDigitalAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeROCAlarm") Then
                            rowCount = names("IncludeROCAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeROCAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeTagEvents") Then
                            rowCount = names("IncludeTagEvents")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeTagEvents = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("IncludeOperatorEvents") Then
                            rowCount = names("IncludeOperatorEvents")
                            If Not values(rowCount) Is Nothing Then
                                group.IncludeOperatorEvents = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("MinPriority") Then
                            rowCount = names("MinPriority")
                            If Not values(rowCount) Is Nothing Then
                                ' The priority bounds are copied as two separate columns, and
                                ' nothing here compares them, so MinPriority and MaxPriority come
                                ' back exactly as the server stored them.
                                group.MinPriority = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("MaxPriority") Then
                            rowCount = names("MaxPriority")
                            If Not values(rowCount) Is Nothing Then
                                group.MaxPriority = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("AlarmGroups") Then
                            rowCount = names("AlarmGroups")
                            If Not values(rowCount) Is Nothing Then
                                ' Unlike the scalar fields, list fields use DirectCast, so the
                                ' stored value must already be a String array. A different array
                                ' type throws instead of being converted.
                                group.AlarmGroups = DirectCast(values(rowCount), String())
                            End If
                        End If
                        If names.ContainsKey("NetworkNodes") Then
                            rowCount = names("NetworkNodes")
                            If Not values(rowCount) Is Nothing Then
                                ' Same requirement as AlarmGroups: the value must already be a
                                ' String array.
                                group.NetworkNodes = DirectCast(values(rowCount), String())
                            End If
                        End If
                        If names.ContainsKey("EMailAlarms") Then
                            rowCount = names("EMailAlarms")
                            If Not values(rowCount) Is Nothing Then
                                ' The email block starts here and follows the same pattern. Three
                                ' password-style fields further down are the only ones that depend
                                ' on the requested name as well as the column.
                                group.EMailAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailFromAddress") Then
                            rowCount = names("EMailFromAddress")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailFromAddress = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailToAddress") Then
                            rowCount = names("EMailToAddress")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailToAddress = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForEMailToAddress") Then
                            rowCount = names("UseTagValueForEMailToAddress")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForEMailToAddress = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForEMailToAddress") Then
                            rowCount = names("TagForEMailToAddress")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForEMailToAddress = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailResend") Then
                            rowCount = names("EMailResend")
                            If Not values(rowCount) Is Nothing Then
                                ' Resend settings are read whatever EMailResend holds, so resend
                                ' addresses and resend filters are returned for every group that
                                ' has those columns.
                                group.EMailResend = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailResendContinuously") Then
                            rowCount = names("EMailResendContinuously")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailResendContinuously = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailResendToAddress") Then
                            rowCount = names("EMailResendToAddress")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailResendToAddress = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForEMailResendToAddress") Then
                            rowCount = names("UseTagValueForEMailResendToAddress")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForEMailResendToAddress = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForEMailResendToAddress") Then
                            rowCount = names("TagForEMailResendToAddress")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForEMailResendToAddress = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("ResendIncludeActiveAlarm") Then
                            rowCount = names("ResendIncludeActiveAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.ResendIncludeActiveAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("ResendIncludeNotActiveAlarm") Then
                            rowCount = names("ResendIncludeNotActiveAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.ResendIncludeNotActiveAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("ResendIncludeActiveAckedAlarm") Then
                            rowCount = names("ResendIncludeActiveAckedAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.ResendIncludeActiveAckedAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("ResendIncludeNotActiveAckedAlarm") Then
                            rowCount = names("ResendIncludeNotActiveAckedAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.ResendIncludeNotActiveAckedAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("ResendTimeDelay") Then
                            rowCount = names("ResendTimeDelay")
                            If Not values(rowCount) Is Nothing Then
                                group.ResendTimeDelay = values(rowCount)
                            End If
                        End If

                        If names.ContainsKey("EMailCCAddress") Then
                            rowCount = names("EMailCCAddress")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailCCAddress = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailOutgoingMailServer") Then
                            rowCount = names("EMailOutgoingMailServer")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailOutgoingMailServer = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailUseCredentials") Then
                            rowCount = names("EMailUseCredentials")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailUseCredentials = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailUsername") Then
                            rowCount = names("EMailUsername")
                            If Not values(rowCount) Is Nothing Then
                                ' The user name is returned for every group; only the matching
                                ' password below is held back for real group names.
                                group.EMailUsername = values(rowCount)
                            End If
                        End If
                        ' Password fields are copied only when the requested name is
                        ' "return_defaults". For any real group name, EMailPassword keeps the
                        ' AlarmNotification default, so a read does not hand back the stored mail
                        ' password.
                        If name = "return_defaults" Then
                            If names.ContainsKey("EMailPassword") Then
                                rowCount = names("EMailPassword")
                                If Not values(rowCount) Is Nothing Then
                                    ' This is inside both guards: the requested name must be
                                    ' "return_defaults" and the column must exist. Because name is
                                    ' the caller's argument, the same guard applies to every row
                                    ' of an all-groups read, so passwords come back for all rows
                                    ' or for none.
                                    group.EMailPassword = values(rowCount)
                                End If
                            End If
                        End If
                        If names.ContainsKey("EMailOutgoingPortNumber") Then
                            rowCount = names("EMailOutgoingPortNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailOutgoingPortNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("AlternateMailConnection") Then
                            rowCount = names("AlternateMailConnection")
                            If Not values(rowCount) Is Nothing Then
                                group.AlternateMailConnection = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailSSL") Then
                            rowCount = names("EMailSSL")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailSSL = values(rowCount)
                            End If
                        End If
                        ' EmailSSL3, EmailTLS, EmailTLS11 and EmailTLS12 are spelled with a
                        ' lower-case m, unlike EMailSSL. Since lookups are case-sensitive, each
                        ' key must match the server's column name exactly or the flag keeps its
                        ' default.
                        If names.ContainsKey("EmailSSL3") Then
                            rowCount = names("EmailSSL3")
                            If Not values(rowCount) Is Nothing Then
                                ' Each security flag is copied on its own; nothing here requires
                                ' that only one of SSL, SSL3 or the TLS flags is set.
                                group.EmailSSL3 = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EmailTLS") Then
                            rowCount = names("EmailTLS")
                            If Not values(rowCount) Is Nothing Then
                                group.EmailTLS = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EmailTLS11") Then
                            rowCount = names("EmailTLS11")
                            If Not values(rowCount) Is Nothing Then
                                group.EmailTLS11 = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EmailTLS12") Then
                            rowCount = names("EmailTLS12")
                            If Not values(rowCount) Is Nothing Then
                                group.EmailTLS12 = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EmailSubject") Then
                            rowCount = names("EmailSubject")
                            If Not values(rowCount) Is Nothing Then
                                ' EmailSubject also uses the lower-case m spelling, while
                                ' EMailSubjectFromAlarmMessage below uses the upper-case M; both
                                ' must match the server's spelling exactly.
                                group.EmailSubject = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailSubjectFromAlarmMessage") Then
                            rowCount = names("EMailSubjectFromAlarmMessage")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailSubjectFromAlarmMessage = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeItemNames") Then
                            rowCount = names("EMailIncludeItemNames")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeItemNames = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmID") Then
                            rowCount = names("EMailIncludeAlarmID")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmID = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmType") Then
                            rowCount = names("EMailIncludeAlarmType")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmType = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmGroup") Then
                            rowCount = names("EMailIncludeAlarmGroup")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmGroup = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmPriority") Then
                            rowCount = names("EMailIncludeAlarmPriority")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmPriority = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmText") Then
                            rowCount = names("EMailIncludeAlarmText")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmText = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmActiveStatus") Then
                            rowCount = names("EMailIncludeAlarmActiveStatus")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmActiveStatus = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmAcknowledgedStatus") Then
                            rowCount = names("EMailIncludeAlarmAcknowledgedStatus")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmAcknowledgedStatus = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeTimeDelay") Then
                            rowCount = names("EMailIncludeTimeDelay")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeTimeDelay = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmValue") Then
                            rowCount = names("EMailIncludeAlarmValue")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmValue = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailAlarmValueFormat") Then
                            rowCount = names("EMailAlarmValueFormat")
                            If Not values(rowCount) Is Nothing Then
                                ' Format strings such as EMailAlarmValueFormat are copied as
                                ' stored; no format is checked or applied during this read.
                                group.EMailAlarmValueFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeClearedValue") Then
                            rowCount = names("EMailIncludeClearedValue")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeClearedValue = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailClearedValueFormat") Then
                            rowCount = names("EMailClearedValueFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailClearedValueFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmLimit") Then
                            rowCount = names("EMailIncludeAlarmLimit")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmLimit = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailAlarmLimitFormat") Then
                            rowCount = names("EMailAlarmLimitFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailAlarmLimitFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeDocument") Then
                            rowCount = names("EMailIncludeDocument")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeDocument = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeComment") Then
                            rowCount = names("EMailIncludeComment")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeComment = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAlarmTime") Then
                            rowCount = names("EMailIncludeAlarmTime")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAlarmTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeClearedTime") Then
                            rowCount = names("EMailIncludeClearedTime")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeClearedTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncludeAcknowledgedTime") Then
                            rowCount = names("EMailIncludeAcknowledgedTime")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncludeAcknowledgedTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailDateAndTimeFormat") Then
                            rowCount = names("EMailDateAndTimeFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailDateAndTimeFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailDateOffset") Then
                            rowCount = names("EMailDateOffset")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailDateOffset = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailDisableSendingMultipleEMails") Then
                            rowCount = names("EMailDisableSendingMultipleEMails")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailDisableSendingMultipleEMails = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailDisableSendingTimePeriodMinutes") Then
                            rowCount = names("EMailDisableSendingTimePeriodMinutes")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailDisableSendingTimePeriodMinutes = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailEnableAcknowledge") Then
                            rowCount = names("EMailEnableAcknowledge")
                            If Not values(rowCount) Is Nothing Then
                                ' The acknowledge-by-reply settings follow. The incoming server,
                                ' port and user name and the response text are returned for any
                                ' group, while the two passwords in this section stay behind the
                                ' "return_defaults" guard.
                                group.EMailEnableAcknowledge = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncomingMailServer") Then
                            rowCount = names("EMailIncomingMailServer")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncomingMailServer = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncomingPortNumber") Then
                            rowCount = names("EMailIncomingPortNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncomingPortNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailIncomingUsername") Then
                            rowCount = names("EMailIncomingUsername")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailIncomingUsername = values(rowCount)
                            End If
                        End If
                        ' Same rule as EMailPassword: the incoming mail password is copied only
                        ' for "return_defaults".
                        If name = "return_defaults" Then
                            If names.ContainsKey("EMailIncomingPassword") Then
                                rowCount = names("EMailIncomingPassword")
                                If Not values(rowCount) Is Nothing Then
                                    group.EMailIncomingPassword = values(rowCount)
                                End If
                            End If
                        End If
                        If names.ContainsKey("EMailRequiredResponseToAcknowledge") Then
                            rowCount = names("EMailRequiredResponseToAcknowledge")
                            If Not values(rowCount) Is Nothing Then
                                group.EMailRequiredResponseToAcknowledge = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("EMailAcknowledgeSecurityUserName") Then
                            rowCount = names("EMailAcknowledgeSecurityUserName")
                            If Not values(rowCount) Is Nothing Then
                                ' The acknowledge user name is returned for every group; only its
                                ' password is held back below.
                                group.EMailAcknowledgeSecurityUserName = values(rowCount)
                            End If
                        End If
                        ' Same rule as the other two password fields: the acknowledge security
                        ' password is copied only for "return_defaults".
                        If name = "return_defaults" Then
                            If names.ContainsKey("EMailAcknowledgeSecurityPassword") Then
                                rowCount = names("EMailAcknowledgeSecurityPassword")
                                If Not values(rowCount) Is Nothing Then
                                    group.EMailAcknowledgeSecurityPassword = values(rowCount)
                                End If
                            End If
                        End If
                        If names.ContainsKey("SMSAlarms") Then
                            rowCount = names("SMSAlarms")
                            If Not values(rowCount) Is Nothing Then
                                ' The SMS block starts here, built like the email block. Only the
                                ' API key and the authentication token depend on the requested
                                ' name.
                                group.SMSAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSProvider") Then
                            rowCount = names("SMSProvider")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSProvider = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSFromNumber") Then
                            rowCount = names("SMSFromNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSFromNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSToNumber") Then
                            rowCount = names("SMSToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForSMSToNumber") Then
                            rowCount = names("UseTagValueForSMSToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForSMSToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForSMSToNumber") Then
                            rowCount = names("TagForSMSToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForSMSToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSAccountUsername") Then
                            rowCount = names("SMSAccountUsername")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSAccountUsername = values(rowCount)
                            End If
                        End If
                        ' Combining the tests with AndAlso gives the same result as the nested
                        ' form used for EMailPassword: for any other name the key lookup is not
                        ' even made.
                        If name = "return_defaults" AndAlso names.ContainsKey("SMSAccountAPIKey") Then
                            rowCount = names("SMSAccountAPIKey")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSAccountAPIKey = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSAccountSID") Then
                            rowCount = names("SMSAccountSID")
                            If Not values(rowCount) Is Nothing Then
                                ' SMSAccountSID is not guarded and comes back for every group,
                                ' unlike the API key above and the authentication token below.
                                group.SMSAccountSID = values(rowCount)
                            End If
                        End If
                        ' Same guard as the SMS API key: the token is copied only when the
                        ' requested name is "return_defaults".
                        If name = "return_defaults" AndAlso names.ContainsKey("SMSAuthenticationToken") Then
                            rowCount = names("SMSAuthenticationToken")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSAuthenticationToken = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSResend") Then
                            rowCount = names("SMSResend")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSResend = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSResendContinuously") Then
                            rowCount = names("SMSResendContinuously")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSResendContinuously = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSResendToNumber") Then
                            rowCount = names("SMSResendToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSResendToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForSMSResendToNumber") Then
                            rowCount = names("UseTagValueForSMSResendToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForSMSResendToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForSMSResendToNumber") Then
                            rowCount = names("TagForSMSResendToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForSMSResendToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSResendIncludeActiveAlarm") Then
                            rowCount = names("SMSResendIncludeActiveAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSResendIncludeActiveAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSResendIncludeNotActiveAlarm") Then
                            rowCount = names("SMSResendIncludeNotActiveAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSResendIncludeNotActiveAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSResendIncludeActiveAckedAlarm") Then
                            rowCount = names("SMSResendIncludeActiveAckedAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSResendIncludeActiveAckedAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSResendIncludeNotActiveAckedAlarm") Then
                            rowCount = names("SMSResendIncludeNotActiveAckedAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSResendIncludeNotActiveAckedAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSResendTimeDelay") Then
                            rowCount = names("SMSResendTimeDelay")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSResendTimeDelay = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmID") Then
                            rowCount = names("SMSIncludeAlarmID")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmID = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmType") Then
                            rowCount = names("SMSIncludeAlarmType")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmType = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmGroup") Then
                            rowCount = names("SMSIncludeAlarmGroup")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmGroup = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmPriority") Then
                            rowCount = names("SMSIncludeAlarmPriority")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmPriority = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmText") Then
                            rowCount = names("SMSIncludeAlarmText")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmText = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmActiveStatus") Then
                            rowCount = names("SMSIncludeAlarmActiveStatus")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmActiveStatus = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmAcknowledgedStatus") Then
                            rowCount = names("SMSIncludeAlarmAcknowledgedStatus")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmAcknowledgedStatus = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeTimeDelay") Then
                            rowCount = names("SMSIncludeTimeDelay")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeTimeDelay = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmValue") Then
                            rowCount = names("SMSIncludeAlarmValue")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmValue = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSAlarmValueFormat") Then
                            rowCount = names("SMSAlarmValueFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSAlarmValueFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeClearedValue") Then
                            rowCount = names("SMSIncludeClearedValue")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeClearedValue = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSClearedValueFormat") Then
                            rowCount = names("SMSClearedValueFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSClearedValueFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmTime") Then
                            rowCount = names("SMSIncludeAlarmTime")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeClearedTime") Then
                            rowCount = names("SMSIncludeClearedTime")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeClearedTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAcknowledgedTime") Then
                            rowCount = names("SMSIncludeAcknowledgedTime")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAcknowledgedTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSDateAndTimeFormat") Then
                            rowCount = names("SMSDateAndTimeFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSDateAndTimeFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeAlarmLimit") Then
                            rowCount = names("SMSIncludeAlarmLimit")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeAlarmLimit = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSAlarmLimitFormat") Then
                            rowCount = names("SMSAlarmLimitFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSAlarmLimitFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeDocument") Then
                            rowCount = names("SMSIncludeDocument")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeDocument = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeComment") Then
                            rowCount = names("SMSIncludeComment")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeComment = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSDisableSendingMultipleSMS") Then
                            rowCount = names("SMSDisableSendingMultipleSMS")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSDisableSendingMultipleSMS = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSDisableSendingTimePeriodMinutes") Then
                            rowCount = names("SMSDisableSendingTimePeriodMinutes")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSDisableSendingTimePeriodMinutes = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSIncludeItemNames") Then
                            rowCount = names("SMSIncludeItemNames")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSIncludeItemNames = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("SMSDateOffset") Then
                            rowCount = names("SMSDateOffset")
                            If Not values(rowCount) Is Nothing Then
                                group.SMSDateOffset = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceAlarms") Then
                            rowCount = names("VoiceAlarms")
                            If Not values(rowCount) Is Nothing Then
                                ' The voice block starts here with the same layout as SMS. The
                                ' voice API key and authentication token are the only guarded
                                ' fields in it.
                                group.VoiceAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceProvider") Then
                            rowCount = names("VoiceProvider")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceProvider = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceFromNumber") Then
                            rowCount = names("VoiceFromNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceFromNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceToNumber") Then
                            rowCount = names("VoiceToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForVoiceToNumber") Then
                            rowCount = names("UseTagValueForVoiceToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForVoiceToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForVoiceToNumber") Then
                            rowCount = names("TagForVoiceToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForVoiceToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceAccountUsername") Then
                            rowCount = names("VoiceAccountUsername")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceAccountUsername = values(rowCount)
                            End If
                        End If
                        ' As with SMS, the voice API key is copied only for "return_defaults"; for
                        ' real group names it keeps the AlarmNotification default.
                        If name = "return_defaults" AndAlso names.ContainsKey("VoiceAccountAPIKey") Then
                            rowCount = names("VoiceAccountAPIKey")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceAccountAPIKey = values(rowCount)
                            End If
                        End If

                        If names.ContainsKey("WebhookAlarms") Then
                            rowCount = names("WebhookAlarms")
                            If Not values(rowCount) Is Nothing Then
                                ' The webhook columns are read between the voice account fields
                                ' and the rest of the voice block; this position has no effect
                                ' because each column is found by name.
                                group.WebhookAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("WebhookTitle") Then
                            rowCount = names("WebhookTitle")
                            If Not values(rowCount) Is Nothing Then
                                group.WebhookTitle = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("WebhookEndpoints") Then
                            rowCount = names("WebhookEndpoints")
                            If Not values(rowCount) Is Nothing Then
                                ' WebhookEndpoints uses late-bound conversion rather than
                                ' DirectCast, unlike AlarmGroups and NetworkNodes, so its stored
                                ' value is converted to the property's type at run time.
                                group.WebhookEndpoints = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("WebhookDisableSendingMultiple") Then
                            rowCount = names("WebhookDisableSendingMultiple")
                            If Not values(rowCount) Is Nothing Then
                                group.WebhookDisableSendingMultiple = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("WebhookDisableSendingTimePeriodMinutes") Then
                            rowCount = names("WebhookDisableSendingTimePeriodMinutes")
                            If Not values(rowCount) Is Nothing Then
                                group.WebhookDisableSendingTimePeriodMinutes = values(rowCount)
                            End If
                        End If

                        If names.ContainsKey("VoiceLanguage") Then
                            rowCount = names("VoiceLanguage")
                            If Not values(rowCount) Is Nothing Then
                                ' VoiceLanguage and the remaining voice fields continue the voice
                                ' block after the webhook columns.
                                group.VoiceLanguage = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceAccountSID") Then
                            rowCount = names("VoiceAccountSID")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceAccountSID = values(rowCount)
                            End If
                        End If
                        ' The voice authentication token follows the same guard as the voice API
                        ' key.
                        If name = "return_defaults" AndAlso names.ContainsKey("VoiceAuthenticationToken") Then
                            rowCount = names("VoiceAuthenticationToken")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceAuthenticationToken = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceResend") Then
                            rowCount = names("VoiceResend")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceResend = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceResendContinuously") Then
                            rowCount = names("VoiceResendContinuously")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceResendContinuously = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceResendToNumber") Then
                            rowCount = names("VoiceResendToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceResendToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForVoiceResendToNumber") Then
                            rowCount = names("UseTagValueForVoiceResendToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForVoiceResendToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForVoiceResendToNumber") Then
                            rowCount = names("TagForVoiceResendToNumber")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForVoiceResendToNumber = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceResendIncludeActiveAlarm") Then
                            rowCount = names("VoiceResendIncludeActiveAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceResendIncludeActiveAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceResendIncludeNotActiveAlarm") Then
                            rowCount = names("VoiceResendIncludeNotActiveAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceResendIncludeNotActiveAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceResendIncludeActiveAckedAlarm") Then
                            rowCount = names("VoiceResendIncludeActiveAckedAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceResendIncludeActiveAckedAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceResendIncludeNotActiveAckedAlarm") Then
                            rowCount = names("VoiceResendIncludeNotActiveAckedAlarm")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceResendIncludeNotActiveAckedAlarm = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceResendTimeDelay") Then
                            rowCount = names("VoiceResendTimeDelay")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceResendTimeDelay = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmID") Then
                            rowCount = names("VoiceIncludeAlarmID")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmID = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmType") Then
                            rowCount = names("VoiceIncludeAlarmType")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmType = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmGroup") Then
                            rowCount = names("VoiceIncludeAlarmGroup")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmGroup = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmPriority") Then
                            rowCount = names("VoiceIncludeAlarmPriority")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmPriority = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmText") Then
                            rowCount = names("VoiceIncludeAlarmText")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmText = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmActiveStatus") Then
                            rowCount = names("VoiceIncludeAlarmActiveStatus")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmActiveStatus = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmAcknowledgedStatus") Then
                            rowCount = names("VoiceIncludeAlarmAcknowledgedStatus")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmAcknowledgedStatus = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeTimeDelay") Then
                            rowCount = names("VoiceIncludeTimeDelay")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeTimeDelay = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmValue") Then
                            rowCount = names("VoiceIncludeAlarmValue")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmValue = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceAlarmValueFormat") Then
                            rowCount = names("VoiceAlarmValueFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceAlarmValueFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeClearedValue") Then
                            rowCount = names("VoiceIncludeClearedValue")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeClearedValue = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceClearedValueFormat") Then
                            rowCount = names("VoiceClearedValueFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceClearedValueFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmTime") Then
                            rowCount = names("VoiceIncludeAlarmTime")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeClearedTime") Then
                            rowCount = names("VoiceIncludeClearedTime")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeClearedTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAcknowledgedTime") Then
                            rowCount = names("VoiceIncludeAcknowledgedTime")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAcknowledgedTime = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceDateAndTimeFormat") Then
                            rowCount = names("VoiceDateAndTimeFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceDateAndTimeFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeAlarmLimit") Then
                            rowCount = names("VoiceIncludeAlarmLimit")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeAlarmLimit = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceAlarmLimitFormat") Then
                            rowCount = names("VoiceAlarmLimitFormat")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceAlarmLimitFormat = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeDocument") Then
                            rowCount = names("VoiceIncludeDocument")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeDocument = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeComment") Then
                            rowCount = names("VoiceIncludeComment")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeComment = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceDisableSendingMultipleVoice") Then
                            rowCount = names("VoiceDisableSendingMultipleVoice")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceDisableSendingMultipleVoice = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceDisableSendingTimePeriodMinutes") Then
                            rowCount = names("VoiceDisableSendingTimePeriodMinutes")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceDisableSendingTimePeriodMinutes = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceIncludeItemNames") Then
                            rowCount = names("VoiceIncludeItemNames")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceIncludeItemNames = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("VoiceDateOffset") Then
                            rowCount = names("VoiceDateOffset")
                            If Not values(rowCount) Is Nothing Then
                                group.VoiceDateOffset = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForActiveAlarms") Then
                            rowCount = names("UseTagValueForActiveAlarms")
                            If Not values(rowCount) Is Nothing Then
                                ' The tag-output settings start here: pairs of a UseTagValueFor
                                ' flag and a TagFor name, each read as its own column with no link
                                ' between the two values.
                                group.UseTagValueForActiveAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForActiveAlarms") Then
                            rowCount = names("TagForActiveAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForActiveAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForActiveNotAckedAlarms") Then
                            rowCount = names("UseTagValueForActiveNotAckedAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForActiveNotAckedAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForActiveNotAckedAlarms") Then
                            rowCount = names("TagForActiveNotAckedAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForActiveNotAckedAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForActiveAckedAlarms") Then
                            rowCount = names("UseTagValueForActiveAckedAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForActiveAckedAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForActiveAckedAlarms") Then
                            rowCount = names("TagForActiveAckedAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForActiveAckedAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForNotActiveNotAckedAlarms") Then
                            rowCount = names("UseTagValueForNotActiveNotAckedAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForNotActiveNotAckedAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForNotActiveNotAckedAlarms") Then
                            rowCount = names("TagForNotActiveNotAckedAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForNotActiveNotAckedAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForNotActiveAckedAlarms") Then
                            rowCount = names("UseTagValueForNotActiveAckedAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForNotActiveAckedAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForNotActiveAckedAlarms") Then
                            rowCount = names("TagForNotActiveAckedAlarms")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForNotActiveAckedAlarms = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForActiveAlarmsCount") Then
                            rowCount = names("UseTagValueForActiveAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForActiveAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForActiveAlarmsCount") Then
                            rowCount = names("TagForActiveAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForActiveAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForActiveNotAckedAlarmsCount") Then
                            rowCount = names("UseTagValueForActiveNotAckedAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForActiveNotAckedAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForActiveNotAckedAlarmsCount") Then
                            rowCount = names("TagForActiveNotAckedAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForActiveNotAckedAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForActiveAckedAlarmsCount") Then
                            rowCount = names("UseTagValueForActiveAckedAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForActiveAckedAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForActiveAckedAlarmsCount") Then
                            rowCount = names("TagForActiveAckedAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForActiveAckedAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForNotActiveNotAckedAlarmsCount") Then
                            rowCount = names("UseTagValueForNotActiveNotAckedAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForNotActiveNotAckedAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForNotActiveNotAckedAlarmsCount") Then
                            rowCount = names("TagForNotActiveNotAckedAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForNotActiveNotAckedAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForNotActiveAckedAlarmsCount") Then
                            rowCount = names("UseTagValueForNotActiveAckedAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForNotActiveAckedAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForNotActiveAckedAlarmsCount") Then
                            rowCount = names("TagForNotActiveAckedAlarmsCount")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForNotActiveAckedAlarmsCount = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("UseTagValueForNumberOfActiveAlarmsInPeriod") Then
                            rowCount = names("UseTagValueForNumberOfActiveAlarmsInPeriod")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForNumberOfActiveAlarmsInPeriod = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForNumberOfActiveAlarmsInPeriod") Then
                            rowCount = names("TagForNumberOfActiveAlarmsInPeriod")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForNumberOfActiveAlarmsInPeriod = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TimePeriodForNumberOfActiveAlarms") Then
                            rowCount = names("TimePeriodForNumberOfActiveAlarms")
                            If Not values(rowCount) Is Nothing Then
                                ' The period value is copied as stored; no unit or range is
                                ' applied to it here.
                                group.TimePeriodForNumberOfActiveAlarms = values(rowCount)
                            End If
                        End If

                        If names.ContainsKey("StoreNumberOfActiveAlarmsInPeriod") Then
                            rowCount = names("StoreNumberOfActiveAlarmsInPeriod")
                            If Not values(rowCount) Is Nothing Then
                                ' The store flag and its folder path are read independently, so
                                ' the folder path is returned whatever the store flag holds.
                                group.StoreNumberOfActiveAlarmsInPeriod = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("FolderPathForNumberOfActiveAlarmsInPeriod") Then
                            rowCount = names("FolderPathForNumberOfActiveAlarmsInPeriod")
                            If Not values(rowCount) Is Nothing Then
                                group.FolderPathForNumberOfActiveAlarmsInPeriod = values(rowCount)
                            End If
                        End If

                        If names.ContainsKey("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod") Then
                            rowCount = names("UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod")
                            If Not values(rowCount) Is Nothing Then
                                group.UseTagValueForNumberOfAlarmsStillActiveMoreThanPeriod = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TagForNumberOfAlarmsStillActiveMoreThanPeriod") Then
                            rowCount = names("TagForNumberOfAlarmsStillActiveMoreThanPeriod")
                            If Not values(rowCount) Is Nothing Then
                                group.TagForNumberOfAlarmsStillActiveMoreThanPeriod = values(rowCount)
                            End If
                        End If
                        If names.ContainsKey("TimePeriodForNumberOfAlarmsStillActive") Then
                            rowCount = names("TimePeriodForNumberOfAlarmsStillActive")
                            If Not values(rowCount) Is Nothing Then
                                ' This is the last column read. Any column the server sends beyond
                                ' the names looked up in this method is ignored, since the object
                                ' is filled only through these lookups.
                                group.TimePeriodForNumberOfAlarmsStillActive = values(rowCount)
                            End If
                        End If
                        ' Only rows whose status was Success get this far, so every group in the
                        ' list was read completely.
                        groups.Add(group)
                    End If
                Next row
                ' The reply shape follows the flag: a list for all groups, a single object
                ' otherwise.
                If GetAllGroups Then
                    ' For an all-groups read the list is returned even when empty, giving HTTP 200
                    ' with an empty array instead of 404.
                    Return New ObjectResult(groups)
                ElseIf groups.Count > 0 Then
                    ' With the single-row wrapping above, groups holds at most one entry on this
                    ' path, so this returns that entry as a plain object rather than a list.
                    Return New ObjectResult(groups(0))
                Else
                    ' Reached when the one row's own status was not Success; that row is then
                    ' reported as not found rather than as an error.
                    Return New NotFoundResult()
                End If
            Else
                ' On failure data(1) holds the error text instead of column names, converted
                ' implicitly to String.
                Dim errmsg As String = data(1)
                If errmsg.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                ElseIf errmsg.Contains("Does Not Exist") Then
                    ' Here the match is on "Does Not Exist" with capitals, and String.Contains is
                    ' case-sensitive, so the phrase differs from the lower-case "does not exist"
                    ' the update methods look for.
                    Return New NotFoundResult()
                Else
                    ' Errors that are neither access denied nor a missing group are raised as
                    ' exceptions instead of being returned as an ERROR body.
                    Throw New Exception(errmsg)
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds CSV text for all groups: the header line first, then one line per group in server
        ''' order. Access denied throws UnauthorizedAccessException instead of returning 401,
        ''' because the result is a string and not an action result.
        ''' </summary>
        Public Shared Function ExportCSVAlarmNotification(session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional remoteCred As String = Nothing) As String
            ' A String array reply: the status first, then one CSV line per group.
            Dim data As String()
            Dim header As String

            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' The local header comes from the library without credentials; only the rows call
                ' needs the session's user name and password.
                header = OASAlarmNotification.CSVAlarmNotificationHeaderString()
                data = OASAlarmNotification.SecureGetCSVAlarmNotificationStrings(session.Username, session.CryptPassword, True)
            Else

                ' The header is fetched from the same remote node as the rows, so its columns
                ' match theirs.
                Dim hdr() As Object = RESTServiceModule.GetLDCData("CSVAlarmNotificationHeaderString", {1}, networknode, ldc)
                ' A Nothing header reply throws before any rows are requested, so no partial
                ' export is produced.
                If hdr Is Nothing Then Throw New RESTNetworkException
                ' hdr(0) is converted implicitly to String and becomes the first line of the
                ' export; an empty hdr array would throw IndexOutOfRangeException here.
                header = hdr(0)
                ' remoteCred replaces the session password only on the remote path. The local call
                ' always uses the session's own credentials.
                data = DirectCast(RESTServiceModule.GetLDCData("SecureGetCSVAlarmNotificationStrings", {1, "", If(remoteCred, session.CryptPassword)}, networknode, ldc), String())
            End If

            ' A reply with no entries is treated as a transport failure, not as an empty export.
            If data Is Nothing OrElse data.Length < 1 Then
                Throw New RESTNetworkException
            End If

            If data(0) = "Success" Then
                Dim retStr As New StringBuilder
                ' Example: header "A,B" and reply {"Success", "x,1", "y,2"} produce three lines,
                ' "A,B", "x,1" and "y,2", each ending in Environment.NewLine.
                retStr.AppendLine(header)
                ' Every entry equal to "Success" is skipped, including the leading status. All
                ' other entries are written as they are, each followed by a newline from
                ' AppendLine.
                For Each element In data
                    If element <> "Success" Then
                        retStr.AppendLine(element)
                    End If
                Next element
                Return retStr.ToString
            Else
                ' data(1) carries the error text, so a failing reply is expected to hold at least
                ' two entries.
                Dim errmsg As String = data(1)
                If errmsg.Contains("Invalid Security Access") Then
                    ' The exception carries no message, so the server text is dropped for access
                    ' errors.
                    Throw New UnauthorizedAccessException
                ElseIf errmsg.Contains("to Export") Then
                    ' An error containing "to Export" is treated as nothing to export. The caller
                    ' gets the header line alone instead of an error.
                    Return header & vbCrLf
                Else
                    ' Any other server error is raised with its text so that the caller can report
                    ' it.
                    Throw New ApplicationException(errmsg)
                End If
            End If
        End Function

        ''' <summary>
        ''' Imports group rows from an uploaded CSV. The whole file is read into memory and sent to
        ''' the server as one array of lines; whether there is a header line is left to the server.
        ''' On success the reply messages are the server's per-line results.
        ''' </summary>
        Public Shared Function ImportCSVAlarmNotification(session As WebRESTSession, notifications As Stream, Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional remoteCred As String = Nothing) As IActionResult
            ' The uploaded file's lines after splitting, sent to the server in file order.
            Dim data As String()
            ' StreamReader(Stream) decodes as UTF-8 by default and honours a byte order mark at
            ' the start of the file, so a file that begins with a UTF-16 BOM is decoded as UTF-16.
            Dim sr As New StreamReader(notifications)
            Dim filecontents As String = sr.ReadToEnd()
            ' Closing the StreamReader also closes the request stream passed in, so the caller
            ' can't read it again after this call.
            sr.Close()
            ' Splitting on the CR and LF characters separately accepts CRLF, LF-only and CR-only
            ' files. RemoveEmptyEntries drops the blank pieces between CR and LF and any blank
            ' lines. Example: "a" CR LF CR LF "b" becomes {"a", "b"}.
            data = filecontents.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            ' A line holding only spaces is not empty, so it survives the split and is sent to the
            ' server like any other line.
            Dim result As String()
            ' Imports run locally with the session's credentials, or on the chosen node with
            ' remoteCred when one is given.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                result = OASAlarmNotification.SecureCSVImportAlarmNotifications(session.Username, session.CryptPassword, data, True)
            Else
                ' If() falls back to the session password only when remoteCred is Nothing. An
                ' empty remoteCred string is still sent as the credential.
                result = DirectCast(RESTServiceModule.GetLDCData("SecureCSVImportAlarmNotifications", {1, "", If(remoteCred, session.CryptPassword), data}, networknode, ldc), String())
            End If

            ' At least two entries are required even on success. A reply holding only a status is
            ' treated the same as no reply.
            If result Is Nothing OrElse result.Length < 2 Then
                Throw New RESTNetworkException
            End If

            Dim messages As New List(Of String)
            ' The response holds the same list object as messages, so lines added in the success
            ' loop below reach the response without assigning it again.
            Dim response2 As New Messages.Response() With {
                .status = If(result(0) = "Success", "OK", "ERROR"),
                .messages = messages
            }
            ' Every entry after the status is passed on as a message, in server order.
            If result(0) = "Success" Then
                ' Starts at 1 to skip the status. Example: reply {"Success", "r1", "r2"} gives OK
                ' with messages {"r1", "r2"}.
                For x = 1 To result.Length - 1
                    messages.Add(result(x))
                Next
            Else
                ' result(1) exists because the length check above requires at least two entries.
                Dim errmsg As String = result(1)
                If errmsg.Contains("Invalid Security Access") Then
                    ' Access denied gives 401 with no body, which is unlike the export, where it
                    ' throws.
                    Return New UnauthorizedResult()
                Else
                    ' The shared messages list is replaced, so the body carries only the server's
                    ' error text.
                    response2.status = "ERROR"
                    response2.messages = New List(Of String) From {errmsg}
                End If
            End If
            ' The OK and ERROR bodies both leave through ObjectResult with HTTP 200; only the
            ' status field tells them apart.
            Return New ObjectResult(response2)
        End Function

        ''' <summary>
        ''' Builds CSV text for the notification endpoints, following the same layout as the group
        ''' export: the header first, then one line per server row.
        ''' </summary>
        Public Shared Function ExportCSVAlarmNotificationEndpoints(session As WebRESTSession, Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional remoteCred As String = Nothing) As String
            ' Reply array: the status first, then one CSV line per endpoint row.
            Dim data As String()
            Dim header As String

            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' As in the group export, the local header needs no credentials; only the rows
                ' call uses the session.
                header = OASAlarmNotification.CSVAlarmNotificationEndpointsHeaderString()
                data = OASAlarmNotification.SecureGetCSVAlarmNotificationEndpointsStrings(session.Username, session.CryptPassword, True)
            Else

                ' The endpoint header is taken from the same remote node as its rows.
                Dim hdr() As Object = RESTServiceModule.GetLDCData("CSVAlarmNotificationEndpointsHeaderString", {1}, networknode, ldc)
                ' A Nothing header reply throws before the rows are requested.
                If hdr Is Nothing Then Throw New RESTNetworkException
                ' The header is the first entry of the remote reply, converted to String.
                header = hdr(0)
                ' remoteCred replaces the session password only on this remote path, as in the
                ' group export; the local call above always uses the session's credentials.
                data = DirectCast(RESTServiceModule.GetLDCData("SecureGetCSVAlarmNotificationEndpointsStrings", {1, "", If(remoteCred, session.CryptPassword)}, networknode, ldc), String())
            End If

            ' A reply with no entries is treated as a transport failure, not as an empty export.
            If data Is Nothing OrElse data.Length < 1 Then
                Throw New RESTNetworkException
            End If

            If data(0) = "Success" Then
                Dim retStr As New StringBuilder
                ' Example: header "H" and reply {"Success", "e1"} give the two lines "H" and "e1".
                retStr.AppendLine(header)
                ' The status entry, and any other entry equal to "Success", is left out of the
                ' output.
                For Each element In data
                    If element <> "Success" Then
                        retStr.AppendLine(element)
                    End If
                Next element
                Return retStr.ToString
            Else
                ' data(1) holds the error text, so a failing reply is expected to have at least
                ' two entries.
                Dim errmsg As String = data(1)
                If errmsg.Contains("Invalid Security Access") Then
                    ' Thrown rather than returned, because this method returns text and not an
                    ' action result.
                    Throw New UnauthorizedAccessException
                Else
                    ' Unlike the group export, every error other than access denied is returned as
                    ' a header-only file rather than thrown.
                    Return header & vbCrLf
                End If
            End If
        End Function

        ''' <summary>
        ''' Imports endpoint rows from an uploaded CSV and reports the server's per-line results. It
        ''' reads, splits and routes the file the same way as the group import.
        ''' </summary>
        Public Shared Function ImportCSVAlarmNotificationEndpoints(session As WebRESTSession, endpoints As Stream, Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional remoteCred As String = Nothing) As IActionResult
            ' Endpoint lines after splitting, passed on in file order.
            Dim data As String()
            ' Same decoding as the group import: UTF-8 by default, with detection of a byte order
            ' mark.
            Dim sr As New StreamReader(endpoints)
            Dim filecontents As String = sr.ReadToEnd()
            ' Closing the reader closes the endpoints stream as well, so it can't be read again
            ' after this call.
            sr.Close()
            ' The split accepts CRLF, LF and CR line ends and drops blank lines, as in the group
            ' import.
            data = filecontents.Split(vbCrLf.ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            ' Holds the server's reply: the status first, then the per-line results.
            Dim result As String()
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                result = OASAlarmNotification.SecureCSVImportAlarmNotificationEndpoints(session.Username, session.CryptPassword, data, True)
            Else
                ' If() tests only for Nothing, so an empty remoteCred is sent as the credential.
                result = DirectCast(RESTServiceModule.GetLDCData("SecureCSVImportAlarmNotificationEndpoints", {1, "", If(remoteCred, session.CryptPassword), data}, networknode, ldc), String())
            End If

            ' A reply needs a status plus at least one message; a bare status counts as no reply.
            If result Is Nothing OrElse result.Length < 2 Then
                Throw New RESTNetworkException
            End If

            Dim messages As New List(Of String)
            ' The response shares the messages list, so the loop below fills the body directly.
            Dim response2 As New Messages.Response() With {
                .status = If(result(0) = "Success", "OK", "ERROR"),
                .messages = messages
            }
            ' Example: reply {"Success", "ok 1", "ok 2"} returns OK with those two messages in
            ' server order.
            If result(0) = "Success" Then
                For x = 1 To result.Length - 1
                    messages.Add(result(x))
                Next
            Else
                ' result(1) exists because the reply was required to have at least two entries.
                Dim errmsg As String = result(1)
                If errmsg.Contains("Invalid Security Access") Then
                    ' Access denied maps to 401. Any other error becomes ERROR with the server
                    ' text as the only message.
                    Return New UnauthorizedResult()
                Else
                    response2.status = "ERROR"
                    response2.messages = New List(Of String) From {errmsg}
                End If
            End If
            Return New ObjectResult(response2)

        End Function

        ''' <summary>
        ''' Sends a test message through the channel named by kind for one group. This call always
        ''' runs on the local node; there is no remote-node routing.
        ''' </summary>
        Public Shared Function TestNotification(session As WebRESTSession, name As String, kind As String) As IActionResult
            ' Reply from whichever test call ran: the status first, then an optional text.
            Dim resp As String()
            ' kind is matched without regard to case, and a Nothing kind becomes "" so that it
            ' falls to the bad-request branch instead of throwing.
            Select Case If(kind, "").ToLower()
                Case "email"
                    ' Each channel calls its own library method with the session's credentials,
                    ' the group name and a trailing False; name is passed as it is, including
                    ' Nothing.
                    resp = OASAlarmNotification.SecureTestEMailAlarmNotification(session.Username, session.CryptPassword, name, False)
                Case "sms"
                    resp = OASAlarmNotification.SecureTestSMSAlarmNotification(session.Username, session.CryptPassword, name, False)
                Case "voice"
                    resp = OASAlarmNotification.SecureTestVoiceAlarmNotification(session.Username, session.CryptPassword, name, False)
                Case "webhook"
                    resp = OASAlarmNotification.SecureTestWebhookAlarmNotification(session.Username, session.CryptPassword, name, False)
                Case Else
                    ' An unknown kind is rejected before any server call, with a 400 body naming
                    ' the problem.
                    Return New BadRequestObjectResult(New With {.status = "Error", .message = "Unknown test type"})
            End Select
            ' A missing or empty reply is treated as a transport failure, not as a failed test.
            If resp Is Nothing OrElse resp.Length = 0 Then
                Throw New RESTNetworkException
            End If
            ' A reply with only a status gives an empty code. On success this falls back to the
            ' default text, and on failure it produces a 400 with an empty message.
            Dim respCode As String = If(resp.Length > 1, resp(1), "")
            ' Success is judged only by the first entry; respCode then supplies the message when
            ' it is not empty.
            If resp(0) = "Success" Then
                ' The server's own text is returned when present; otherwise a fixed confirmation
                ' is used.
                Return New OkObjectResult(New With {.status = "Success", .message = If(String.IsNullOrEmpty(respCode), "Test message sent.", respCode)})
            ElseIf respCode.Contains("Invalid Security Access") Then
                ' Only a failing reply is checked for access denial. An empty respCode contains no
                ' text, so a bare failure status goes to the 400 branch.
                Return New UnauthorizedResult()
            Else
                ' Other failures return 400 with the server text, using the same body shape as the
                ' success reply so that clients can read both the same way.
                Return New ObjectResult(New With {.status = "Error", .message = respCode}) With {.StatusCode = 400}
            End If
        End Function

    End Class
End Namespace
