' Implements the security-group operations behind REST endpoints: creating, updating, deleting and
' reading groups, and exporting or importing them as CSV files. Each operation first rejects a
' blank user, then either calls FENREVELSecurity on this engine or, when a network node or LDC is
' given, forwards the same operation by name through RESTServiceModule.GetLDCData. Write replies
' are string arrays whose first element is "Success" or not and whose second holds the engine's
' message. The methods turn that message into a 401, a 404, an ERROR body or an OK body, and raise
' a Nothing reply as RESTNetworkException. Create and delete notify FENREVELConfig only after the
' engine reports success.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
''' <summary>
''' Every member is Shared and the only shared value is the constant prefix, so each request is
''' handled on its own and callers need no instance and no particular order of calls.
''' </summary>
Public Class SecurityControllerCore

    ''' <summary>
    ''' Prefix passed to SecureGetCSVSecurityStrings and also cut from the front of each returned
    ''' file name by its length, which is 8 characters. Changing it changes both the request and
    ''' where the output file suffixes are cut.
    ''' </summary>
    Private Const SEC_BASE As String = "Security"

    ' POST apis/security
    Public Shared Function CreateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of Messages.Security), Optional ByVal networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        ' In VB a Nothing string compares equal to "", so a session with no username gets a 401
        ' just like an empty one, before any engine call is made.
        If session.Username = "" Then ' INVALID SESSION
            Return New UnauthorizedResult
        Else

            ' The body is built only after the loop. responses collects one text per failed group,
            ' so a single bad group does not stop the groups after it from being attempted.
            Dim results As Messages.Response
            Dim responses As New List(Of String)

            ' An empty list is answered with an ObjectResult carrying status ERROR rather than an
            ' HTTP error code, and nothing is sent to the engine.
            If groups.Count < 1 Then
                results = New Messages.Response
                results.status = "ERROR"
                results.messages = New List(Of String)({"NO GROUPS DEFINED"})
                Return New ObjectResult(results)
            End If

            Dim NamesAndValues As Object()

            For Each m In groups

                ' GetNamesAndValues returns a two-slot array, with the parameter names in slot 0
                ' and their values in slot 1. They are read here, before the name check, so even
                ' an unnamed group is read, although only named groups go on to use them.
                NamesAndValues = m.GetNamesAndValues
                Dim Names() As String = NamesAndValues(0)
                Dim Values() As Object = NamesAndValues(1)

                Dim module_result() As String

                ' Name is the only field checked. A group whose Name is Nothing adds a fixed
                ' message and is skipped. An empty-string name is still sent to the engine.
                If m.Name IsNot Nothing Then  ' CHECK IF REQUIRED FIELDS ARE COMPLETE

                    Dim groupName As String = m.Name

                    ' CREATE THE GROUP
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ' Local path, taken only when both networknode and ldc are Nothing, empty
                        ' or whitespace: the group is added on this engine with the session's user
                        ' and encrypted password.
                        module_result = FENREVELSecurity.SecureAddSecurity(session.Username, session.CryptPassword, groupName)
                    Else
                        ' Remote path, taken when either networknode or ldc has text. The
                        ' operation name and an argument array beginning with 1 are handed to
                        ' GetLDCData, which sends them to the named node or LDC.
                        module_result = RESTServiceModule.GetLDCData("SecureAddSecurity", {1, session.Username, session.CryptPassword, groupName}, networknode, ldc)
                    End If

                    ' A Nothing reply is treated as a lost connection and thrown at once. Groups
                    ' earlier in the list stay created, and no summary body is returned for them.
                    If module_result Is Nothing Then
                        Throw New RESTNetworkException
                    Else
                        ' A failed add records "name message" and moves to the next group with
                        ' Continue For, so parameters are written only after the add on this call
                        ' has succeeded.
                        If module_result(0) <> "Success" Then
                            responses.Add(groupName & " " & module_result(1))
                            Continue For
                        End If
                    End If

                    ' SET THE PARAMETERS
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ' Parameters are written in a second call after the add, using the names
                        ' and values gathered for this group above.
                        module_result = FENREVELSecurity.SecureSetSecurity_Parameter_Values(session.Username, session.CryptPassword, Names, Values, groupName, 2)
                    Else
                        module_result = RESTServiceModule.GetLDCData("SecureSetSecurity_Parameter_Values", {1, session.Username, session.CryptPassword, Names, Values, groupName}, networknode, ldc)
                    End If

                    If module_result Is Nothing Then
                        Throw New RESTNetworkException
                    Else
                        ' A failed parameter write is recorded, but the group added just before it
                        ' is left in place on the engine.
                        If module_result(0) <> "Success" Then responses.Add(groupName & " " & module_result(1))
                    End If

                Else
                    responses.Add("Create group failed, name was not specified.")
                End If

            Next

            ' The OK body is prepared first and replaced only if at least one failure text was
            ' collected.
            results = New Messages.Response
            results.status = "OK"
            results.messages = New List(Of String)({"CREATE COMPLETE"})

            ' The texts are scanned in list order, and any one containing "Invalid Security
            ' Access" turns the whole batch into a 401, dropping the other texts. Otherwise all
            ' the texts become the body with status ERROR, for example {"G1 <engine message>",
            ' "Create group failed, name was not specified."}.
            If responses.Count > 0 Then
                For Each r In responses
                    If r.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                Next
                results.status = "ERROR"
                results.messages = responses
            End If

            ' Reached both on full success and on partial failure. Clients tell the two apart by
            ' the status field, since both return the same HTTP result type.
            Return New ObjectResult(results)
        End If

    End Function

    ' POST apis/security/name
    Public Shared Function CreateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As Messages.Security, Optional ByVal networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        If session.Username = "" Then ' INVALID SESSION
            Return New UnauthorizedResult
        Else

            Dim module_result() As String
            Dim results As Messages.Response
            Dim response As Messages.Response
            Dim groupName As String
            ' A missing body gives an ERROR response, and no engine call is made.
            If group Is Nothing Then
                results = New Messages.Response
                results.status = "ERROR"
                results.messages = New List(Of String)({"GROUP NOT DEFINED"})
                Return New ObjectResult(results)
            Else
                ' A name from the route wins over the body. It becomes groupName and is written
                ' back into group.Name, so the object agrees with the route before its names and
                ' values are read. With no route name, the body's Name is used as it stands.
                If name Is Nothing Then
                    groupName = group.Name
                Else
                    groupName = name
                    group.Name = name
                End If

                ' CREATE THE GROUP
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    module_result = FENREVELSecurity.SecureAddSecurity(session.Username, session.CryptPassword, groupName)
                Else
                    module_result = RESTServiceModule.GetLDCData("SecureAddSecurity", {1, session.Username, session.CryptPassword, groupName}, networknode, ldc)
                End If

                ' Only a Nothing reply from the add is thrown here. A failure reply falls through
                ' to the shared handling below, carrying the add's own message.
                If module_result Is Nothing Then
                    Throw New RESTNetworkException
                End If

                ' SET THE PARAMETERS
                If module_result(0) = "Success" Then
                    Dim NamesAndValues As Object() = group.GetNamesAndValues
                    Dim Names() As String = NamesAndValues(0)
                    Dim Values() As Object = NamesAndValues(1)

                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        module_result = FENREVELSecurity.SecureSetSecurity_Parameter_Values(session.Username, session.CryptPassword, Names, Values, groupName, 2)
                    Else
                        module_result = RESTServiceModule.GetLDCData("SecureSetSecurity_Parameter_Values", {1, session.Username, session.CryptPassword, Names, Values, groupName}, networknode, ldc)
                    End If
                End If

                ' results and response refer to the same object, so the status and message changes
                ' made through results are what is returned through response.
                results = New Messages.Response
                results.status = "OK"
                results.messages = New List(Of String)({"CREATE COMPLETE"})
                response = results
                ' For a successful add, this Nothing check covers the parameter-write reply. For a
                ' failed add, module_result still holds the add reply, which was already checked
                ' above.
                If module_result Is Nothing Then
                    Throw New RESTNetworkException
                Else
                    If module_result(0) <> "Success" Then
                        Dim msg = module_result(1)
                        ' An "Invalid Security Access" anywhere in the text gives a 401. Any other
                        ' failure, including a failed parameter write after a successful add,
                        ' returns ERROR with that single message while the group remains on the
                        ' engine.
                        If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                        results.status = "ERROR"
                        results.messages = New List(Of String)({msg})
                    Else
                        ' The add notification runs only when the final reply is Success. Any
                        ' exception it raises is swallowed, so the client still receives CREATE
                        ' COMPLETE.
                        Try
                            FENREVELConfig.EmitSecurityAdd(session.Username, groupName)
                        Catch
                        End Try
                    End If
                End If
                Return New ObjectResult(response)
            End If

        End If

    End Function


    ' PUT apis/securities
    Public Shared Function UpdateGroups(ByVal session As WebRESTSession, groups As List(Of Messages.Security), Optional ByVal networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        If session.Username = "" Then ' INVALID SESSION
            Return New UnauthorizedResult
        Else

            Dim results As Messages.Response
            Dim responses As New List(Of String)

            ' As with batch create, an empty list gets an ERROR body and no engine call.
            If groups.Count < 1 Then
                results = New Messages.Response
                results.status = "ERROR"
                results.messages = New List(Of String)({"NO GROUPS DEFINED"})
                Return New ObjectResult(results)
            End If

            Dim NamesAndValues As Object()

            For Each m In groups

                ' Unlike batch create, names and values are read only for groups that carry a
                ' name.
                If m.Name IsNot Nothing Then  ' CHECK IF REQUIRED FIELDS ARE COMPLETE

                    NamesAndValues = m.GetNamesAndValues
                    Dim Names() As String = NamesAndValues(0)
                    Dim Values() As Object = NamesAndValues(1)

                    Dim moduleResult() As String
                    Dim groupName As String = m.Name

                    ' SET THE PARAMETERS
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ' Update calls only the parameter write and never adds. A group the engine
                        ' does not hold therefore comes back as a failure message rather than
                        ' being created.
                        moduleResult = FENREVELSecurity.SecureSetSecurity_Parameter_Values(session.Username, session.CryptPassword, Names, Values, groupName, 2)
                    Else
                        moduleResult = RESTServiceModule.GetLDCData("SecureSetSecurity_Parameter_Values", {1, session.Username, session.CryptPassword, Names, Values, groupName}, networknode, ldc)
                    End If

                    If moduleResult Is Nothing Then
                        Throw New RESTNetworkException
                    Else
                        ' Failures are collected per group and the loop continues, so one missing
                        ' group does not block later updates. A Nothing reply still stops the rest
                        ' by throwing.
                        If moduleResult(0) <> "Success" Then responses.Add(groupName & " " & moduleResult(1))
                    End If

                Else
                    responses.Add("Update group failed, name was not specified.")
                End If

            Next

            results = New Messages.Response
            results.status = "OK"
            results.messages = New List(Of String)({"UPDATE COMPLETE"})

            ' Each text is tested for 401 and then for 404 before the next text is looked at, so
            ' the first text matching either phrase decides the result. For example, {"A Group A
            ' not found.", "B Invalid Security Access"} returns 404, because the first entry
            ' matches "not found." before the second is reached.
            If responses.Count > 0 Then
                For Each r In responses
                    If r.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                    If r.Contains("not found.") Then Return New NotFoundResult
                Next
                ' When no collected text maps to an HTTP code, every text is returned with status
                ' ERROR, one entry per failed or unnamed group.
                results.status = "ERROR"
                results.messages = responses
            End If

            Return New ObjectResult(results)
        End If

    End Function

    ' PUT apis/security/name
    Public Shared Function UpdateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As Messages.Security, Optional ByVal networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        If session.Username = "" Then ' INVALID SESSION
            Return New UnauthorizedResult
        Else

            Dim module_result() As String
            Dim results As Messages.Response
            Dim response As Messages.Response
            Dim groupName As String
            ' A missing body gives an ERROR response with no engine call, matching single create.
            If group Is Nothing Then
                results = New Messages.Response
                results.status = "ERROR"
                results.messages = New List(Of String)({"GROUP NOT DEFINED"})
                Return New ObjectResult(results)
            Else
                ' The route name, when present, overrides and is written into the body object,
                ' exactly as in single create, so the names and values read next reflect it.
                If name Is Nothing Then
                    groupName = group.Name
                Else
                    groupName = name
                    group.Name = name
                End If

                Dim NamesAndValues As Object() = group.GetNamesAndValues
                Dim Names() As String = NamesAndValues(0)
                Dim Values() As Object = NamesAndValues(1)

                ' A single parameter-write call: no add is attempted, so updating an unknown group
                ' depends on the engine's failure message.
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    module_result = FENREVELSecurity.SecureSetSecurity_Parameter_Values(session.Username, session.CryptPassword, Names, Values, groupName, 2)
                Else
                    module_result = RESTServiceModule.GetLDCData("SecureSetSecurity_Parameter_Values", {1, session.Username, session.CryptPassword, Names, Values, groupName}, networknode, ldc)
                End If

                results = New Messages.Response
                results.status = "OK"
                results.messages = New List(Of String)({"UPDATE COMPLETE"})
                response = results

                ' The OK body above is returned unchanged unless the reply is a failure. A Nothing
                ' reply is raised as a network error instead.
                If module_result Is Nothing Then
                    Throw New RESTNetworkException
                Else
                    ' "Invalid Security Access" is tested before "not found.", and the period is
                    ' part of the match, so a message reading only "not found" falls through to an
                    ' ERROR body.
                    If module_result(0) <> "Success" Then
                        Dim msg = module_result(1)
                        If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                        If msg.Contains("not found.") Then Return New NotFoundResult
                        results.status = "ERROR"
                        results.messages = New List(Of String)({msg})
                    End If

                End If

                ' No notification is emitted after an update, unlike create and delete.
                Return New ObjectResult(response)
            End If

        End If

    End Function

    ' DELETE apis/security/name
    Public Shared Function DeleteGroup(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        If session.Username = "" Then ' INVALID SESSION
            Return New UnauthorizedResult
        Else

            ' groupName keeps the name for the removal notification. The local call uses groupName
            ' and the remote call uses name, and both hold the same string.
            Dim groupName As String = name ' MAKE A COPY TO EMIT

            Dim module_result() As String
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                module_result = FENREVELSecurity.SecureRemoveSecurity(session.Username, session.CryptPassword, groupName)
            Else
                module_result = RESTServiceModule.GetLDCData("SecureRemoveSecurity", {1, session.Username, session.CryptPassword, name}, networknode, ldc)
            End If

            ' The OK body is built before the reply is examined and is changed in place through
            ' results if the engine reports failure.
            Dim results As New Messages.Response
            results.status = "OK"
            results.messages = New List(Of String)({"DELETE COMPLETE"})
            Dim response As Messages.Response = results

            If module_result Is Nothing Then
                Throw New RESTNetworkException
            Else
                ' Delete maps "does not exist" to 404, a different phrase from the "not found."
                ' used by the updates, so a delete failure worded "not found." returns an ERROR
                ' body here.
                If module_result(0) <> "Success" Then
                    Dim msg = module_result(1)
                    If msg.Contains("Invalid Security Access") Then Return New UnauthorizedResult
                    If msg.Contains("does not exist") Then Return New NotFoundResult
                    results.status = "ERROR"
                    results.messages = New List(Of String)({msg})
                Else
                    ' The removal notification runs only after success. Exceptions from it are
                    ' swallowed, so the reply stays DELETE COMPLETE.
                    Try
                        FENREVELConfig.EmitSecurityRemove(session.Username, groupName)
                    Catch
                    End Try
                End If
            End If

            Return New ObjectResult(response)
        End If


    End Function

    ' GET apis/securities from engine
    ' GET: apis/security/name
    Public Shared Function GetGroupProperties(ByVal un As String, ByVal cryptpassword As String, ByVal GetAllGroups As Boolean, ByVal name As String, ByVal networknode As String, ByVal ldc As String) As IActionResult

        ' Takes the user and encrypted password directly rather than a session. A blank or Nothing
        ' user gets a 401 before any call. GetAllGroups chooses between listing every group and
        ' reading only the one given by name.
        If un = "" Then
            Return New UnauthorizedResult
        End If

        ' The reply is an Object array. Slot 0 is the status and slot 1 the column names. Slot 2
        ' is an array of per-group arrays when all groups are read, or one per-group array
        ' otherwise.
        Dim module_result() As Object
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            module_result = FENREVELSecurity.SecureGetSecurityProperties(un, cryptpassword, name, GetAllGroups)
        Else
            module_result = RESTServiceModule.GetLDCData("SecureGetSecurityProperties", {1, un, cryptpassword, name, GetAllGroups}, networknode, ldc)
        End If

        ' A reply with fewer than two slots cannot carry a status and a message, so it is treated
        ' as a network failure, just like Nothing.
        If module_result Is Nothing OrElse module_result.Length < 2 Then
            Throw New RESTNetworkException
        End If

        ' CStr is needed because slot 0 is typed Object. Only the exact text "Success" takes the
        ' decoding branch.
        If CStr(module_result(0)) = "Success" Then

            Dim securities As New List(Of Messages.Security)
            Dim names() As String = module_result(1)
            Dim groupsArray() As Object
            ' Wrapping the single-group reply in a one-element array lets one loop handle both
            ' shapes. For a named read, groupsArray becomes {module_result(2)}.
            If GetAllGroups Then
                groupsArray = module_result(2)
            Else
                ReDim groupsArray(0)
                groupsArray(0) = module_result(2)
            End If
            Dim values() As Object

            ' BUILD DICTIONARY TO FIND FIELDS REGARDLESS OF POSITION
            Dim htname As New Dictionary(Of String, Object)
            ' Maps each non-blank column name to its first index, so later duplicates are ignored.
            ' For example, names {"X", "GroupName", "EnableAll", "GroupName", ""} give GroupName→1
            ' and EnableAll→2, and the second GroupName and the blank are dropped.
            For i = 0 To (names.GetLength(0) - 1)
                If names(i) <> "" AndAlso htname.ContainsKey(names(i)) = False Then htname.Add(names(i), i)
            Next

            ' Reused for every lookup below. It is an index into the current group's values array,
            ' taken from htname.
            Dim propertyIndex As Integer

            For Each item In groupsArray

                ' Each item is cast to an Object array. Its slot 0 is a per-group status, and only
                ' groups whose status is "Success" become results; any other group is dropped
                ' without a message.
                values = CType(item, Object())
                If CType(values(0), String) = "Success" Then

                    Dim result As New Messages.Security
                    ' The group name comes from the "GroupName" column if the engine sent one,
                    ' otherwise from "Name". If neither column exists, Name keeps its default.
                    If htname.ContainsKey("GroupName") Then
                        propertyIndex = CType(htname("GroupName"), Integer)
                        ' Nothing values are skipped, so an empty cell leaves the property at its
                        ' Messages.Security default instead of assigning Nothing.
                        If values(propertyIndex) IsNot Nothing Then result.Name = CType(values(propertyIndex), String)
                    ElseIf htname.ContainsKey("Name") Then
                        propertyIndex = CType(htname("Name"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.Name = CType(values(propertyIndex), String)
                    End If
                    '    1 GroupName (string)
                    If htname.ContainsKey("EnableAll") Then
                        ' Every property below follows one pattern: find the column index by name,
                        ' then assign the value only when it is not Nothing. Missing columns and
                        ' Nothing values both leave the default. Values are assigned as Object, so
                        ' each assignment relies on implicit conversion to the property's type.
                        propertyIndex = CType(htname("EnableAll"), Integer)
                        ' The numbered notes after each block record an expected order, but lookup
                        ' goes by name through htname. A reply whose columns come in another order
                        ' still fills the same properties.
                        If values(propertyIndex) IsNot Nothing Then result.EnableAll = values(propertyIndex)
                    End If
                    '    2 EnableAll (boolean)
                    If htname.ContainsKey("StartRuntime") Then
                        propertyIndex = CType(htname("StartRuntime"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.StartRuntime = values(propertyIndex)
                    End If
                    '    3 StartRuntime (boolean)
                    If htname.ContainsKey("StopRuntime") Then
                        propertyIndex = CType(htname("StopRuntime"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.StopRuntime = values(propertyIndex)
                    End If
                    '    4 StopRuntime (boolean)
                    If htname.ContainsKey("GetSystemStatus") Then
                        propertyIndex = CType(htname("GetSystemStatus"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetSystemStatus = values(propertyIndex)
                    End If
                    '    5 GetSystemStatus (boolean)
                    If htname.ContainsKey("BrowseOPCServers") Then
                        propertyIndex = CType(htname("BrowseOPCServers"), Integer)
                        ' Each block reads one column and writes one property, so blocks can be
                        ' reordered, added or removed without affecting the others. The only
                        ' ordering that matters is the GroupName-before-Name choice above.
                        If values(propertyIndex) IsNot Nothing Then result.BrowseOPCServers = values(propertyIndex)
                    End If
                    '    6 BrowseOPCServers (boolean)
                    If htname.ContainsKey("GetNetworkNodeNames") Then
                        propertyIndex = CType(htname("GetNetworkNodeNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetNetworkNodeNames = values(propertyIndex)
                    End If
                    '    7 GetNetworkNodeNames (boolean)
                    If htname.ContainsKey("KillLicense") Then
                        propertyIndex = CType(htname("KillLicense"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.KillLicense = values(propertyIndex)
                    End If
                    '    8 KillLicense (boolean)
                    If htname.ContainsKey("UpdateFENREVELVersion") Then
                        propertyIndex = CType(htname("UpdateFENREVELVersion"), Integer)
                        ' The engine column "UpdateFENREVELVersion" fills the property
                        ' UpdateOASVersion. The two names differ, so renaming either side needs
                        ' this key and the property kept in step.
                        If values(propertyIndex) IsNot Nothing Then result.UpdateOASVersion = values(propertyIndex)
                    End If
                    '    9 UpdateFENREVELVersion (boolean)
                    If htname.ContainsKey("GetCustomObjectNames") Then
                        propertyIndex = CType(htname("GetCustomObjectNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetCustomObjectNames = values(propertyIndex)
                    End If
                    '    10 GetCustomObjectNames (boolean)
                    If htname.ContainsKey("SetCustomObject") Then
                        propertyIndex = CType(htname("SetCustomObject"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetCustomObject = values(propertyIndex)
                    End If
                    '    11 SetCustomObject (boolean)
                    If htname.ContainsKey("GetCustomObject") Then
                        propertyIndex = CType(htname("GetCustomObject"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetCustomObject = values(propertyIndex)
                    End If
                    '    12 GetCustomObject (boolean)
                    If htname.ContainsKey("DeleteCustomObject") Then
                        propertyIndex = CType(htname("DeleteCustomObject"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteCustomObject = values(propertyIndex)
                    End If
                    '    13 DeleteCustomObject (boolean)
                    If htname.ContainsKey("ClearCustomObjects") Then
                        propertyIndex = CType(htname("ClearCustomObjects"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.ClearCustomObjects = values(propertyIndex)
                    End If
                    '    14 ClearCustomObjects (boolean)
                    If htname.ContainsKey("AddTagGroup") Then
                        propertyIndex = CType(htname("AddTagGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddTagGroup = values(propertyIndex)
                    End If
                    '    15 AddTagGroup (boolean)
                    If htname.ContainsKey("DeleteTagGroup") Then
                        propertyIndex = CType(htname("DeleteTagGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteTagGroup = values(propertyIndex)
                    End If
                    '    16 DeleteTagGroup (boolean)
                    If htname.ContainsKey("RenameTagGroup") Then
                        propertyIndex = CType(htname("RenameTagGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.RenameTagGroup = values(propertyIndex)
                    End If
                    '    17 RenameTagGroup (boolean)
                    If htname.ContainsKey("AddTag") Then
                        propertyIndex = CType(htname("AddTag"), Integer)
                        ' Dictionary(Of String, Object) uses the default case-sensitive comparer,
                        ' so a column sent as "addtag" would not match this "AddTag" key, and the
                        ' property would keep its default.
                        If values(propertyIndex) IsNot Nothing Then result.AddTag = values(propertyIndex)
                    End If
                    '    18 AddTag (boolean)
                    If htname.ContainsKey("DeleteTag") Then
                        propertyIndex = CType(htname("DeleteTag"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteTag = values(propertyIndex)
                    End If
                    '    19 DeleteTag (boolean)
                    If htname.ContainsKey("DeleteAllTags") Then
                        propertyIndex = CType(htname("DeleteAllTags"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteAllTags = values(propertyIndex)
                    End If
                    '    20 DeleteAllTags (boolean)
                    If htname.ContainsKey("GetTagGroupNames") Then
                        propertyIndex = CType(htname("GetTagGroupNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetTagGroupNames = values(propertyIndex)
                    End If
                    '    21 GetTagGroupNames (boolean)
                    If htname.ContainsKey("GetTagNames") Then
                        propertyIndex = CType(htname("GetTagNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetTagNames = values(propertyIndex)
                    End If
                    '    22 GetTagNames (boolean)
                    If htname.ContainsKey("SetTagParameter") Then
                        propertyIndex = CType(htname("SetTagParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetTagParameter = values(propertyIndex)
                    End If
                    '    23 SetTagParameter (boolean)
                    If htname.ContainsKey("GetTagParameter") Then
                        propertyIndex = CType(htname("GetTagParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetTagParameter = values(propertyIndex)
                    End If
                    '    24 GetTagParameter (boolean)
                    If htname.ContainsKey("SaveTagConfiguration") Then
                        propertyIndex = CType(htname("SaveTagConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveTagConfiguration = values(propertyIndex)
                    End If
                    '    25 SaveTagConfiguration (boolean)
                    If htname.ContainsKey("LoadTagConfiguration") Then
                        propertyIndex = CType(htname("LoadTagConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadTagConfiguration = values(propertyIndex)
                    End If
                    '    26 LoadTagConfiguration (boolean)
                    If htname.ContainsKey("BrowseTagsDisableAll") Then
                        propertyIndex = CType(htname("BrowseTagsDisableAll"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.BrowseTagsDisableAll = values(propertyIndex)
                    End If
                    '    27 BrowseTagsDisableAll (boolean)
                    If htname.ContainsKey("BrowseTagsThatStartWithIncludeList") Then
                        propertyIndex = CType(htname("BrowseTagsThatStartWithIncludeList"), Integer)
                        ' List columns are copied as whatever object the engine returned. A
                        ' Nothing cell leaves the property at its Messages.Security default rather
                        ' than turning it into an empty list.
                        If values(propertyIndex) IsNot Nothing Then result.BrowseTagsThatStartWithIncludeList = values(propertyIndex)
                    End If
                    '    28 BrowseTagsThatStartWithIncludeList (string array)
                    If htname.ContainsKey("BrowseTagsThatStartWithDisableList") Then
                        propertyIndex = CType(htname("BrowseTagsThatStartWithDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.BrowseTagsThatStartWithDisableList = values(propertyIndex)
                    End If
                    '    29 BrowseTagsThatStartWithDisableList (string array)
                    If htname.ContainsKey("AddDriver") Then
                        propertyIndex = CType(htname("AddDriver"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddDriver = values(propertyIndex)
                    End If
                    '    30 AddDriver (boolean)
                    If htname.ContainsKey("DeleteDriver") Then
                        propertyIndex = CType(htname("DeleteDriver"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteDriver = values(propertyIndex)
                    End If
                    '    31 DeleteDriver (boolean)
                    If htname.ContainsKey("GetDriverNames") Then
                        propertyIndex = CType(htname("GetDriverNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetDriverNames = values(propertyIndex)
                    End If
                    '    32 GetDriverNames (boolean)
                    If htname.ContainsKey("SetDriverParameter") Then
                        propertyIndex = CType(htname("SetDriverParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetDriverParameter = values(propertyIndex)
                    End If
                    '    33 SetDriverParameter (boolean)
                    If htname.ContainsKey("GetDriverParameter") Then
                        propertyIndex = CType(htname("GetDriverParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetDriverParameter = values(propertyIndex)
                    End If
                    '    34 GetDriverParameter (boolean)
                    If htname.ContainsKey("DriversDisableAll") Then
                        propertyIndex = CType(htname("DriversDisableAll"), Integer)
                        ' DisableAll and the two prefix lists are separate columns read
                        ' independently. This method only copies what the engine reports and does
                        ' not reconcile them with each other.
                        If values(propertyIndex) IsNot Nothing Then result.DriversDisableAll = values(propertyIndex)
                    End If
                    '    35 DriversDisableAll (boolean)
                    If htname.ContainsKey("DriversThatStartWithIncludeList") Then
                        propertyIndex = CType(htname("DriversThatStartWithIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DriversThatStartWithIncludeList = values(propertyIndex)
                    End If
                    '    36 DriversThatStartWithIncludeList (string array)
                    If htname.ContainsKey("DriversThatStartWithDisableList") Then
                        propertyIndex = CType(htname("DriversThatStartWithDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DriversThatStartWithDisableList = values(propertyIndex)
                    End If
                    '    37 DriversThatStartWithDisableList (string array)
                    If htname.ContainsKey("ReadTagsDisableAll") Then
                        propertyIndex = CType(htname("ReadTagsDisableAll"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.ReadTagsDisableAll = values(propertyIndex)
                    End If
                    '    38 ReadTagsDisableAll (boolean)
                    If htname.ContainsKey("ReadTagsIncludeList") Then
                        propertyIndex = CType(htname("ReadTagsIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.ReadTagsIncludeList = values(propertyIndex)
                    End If
                    '    39 ReadTagsIncludeList (string array)
                    If htname.ContainsKey("ReadTagsDisableList") Then
                        propertyIndex = CType(htname("ReadTagsDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.ReadTagsDisableList = values(propertyIndex)
                    End If
                    '    40 ReadTagsDisableList (string array)
                    If htname.ContainsKey("ReadTagsThatStartWithIncludeList") Then
                        propertyIndex = CType(htname("ReadTagsThatStartWithIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.ReadTagsThatStartWithIncludeList = values(propertyIndex)
                    End If
                    '    41 ReadTagsThatStartWithIncludeList (string array)
                    If htname.ContainsKey("ReadTagsThatStartWithDisableList") Then
                        propertyIndex = CType(htname("ReadTagsThatStartWithDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.ReadTagsThatStartWithDisableList = values(propertyIndex)
                    End If
                    '    42 ReadTagsThatStartWithDisableList (string array)
                    If htname.ContainsKey("WriteTagsDisableAll") Then
                        propertyIndex = CType(htname("WriteTagsDisableAll"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.WriteTagsDisableAll = values(propertyIndex)
                    End If
                    '    43 WriteTagsDisableAll (boolean)
                    If htname.ContainsKey("WriteTagsIncludeList") Then
                        propertyIndex = CType(htname("WriteTagsIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.WriteTagsIncludeList = values(propertyIndex)
                    End If
                    '    44 WriteTagsIncludeList (string array)
                    If htname.ContainsKey("WriteTagsDisableList") Then
                        propertyIndex = CType(htname("WriteTagsDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.WriteTagsDisableList = values(propertyIndex)
                    End If
                    '    45 WriteTagsDisableList (string array)
                    If htname.ContainsKey("WriteTagsThatStartWithIncludeList") Then
                        propertyIndex = CType(htname("WriteTagsThatStartWithIncludeList"), Integer)
                        ' Include and disable lists for tag writes are copied the same way as
                        ' those for tag reads. Each list reaches the client exactly as the engine
                        ' stored it.
                        If values(propertyIndex) IsNot Nothing Then result.WriteTagsThatStartWithIncludeList = values(propertyIndex)
                    End If
                    '    46 WriteTagsThatStartWithIncludeList (string array)
                    If htname.ContainsKey("WriteTagsThatStartWithDisableList") Then
                        propertyIndex = CType(htname("WriteTagsThatStartWithDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.WriteTagsThatStartWithDisableList = values(propertyIndex)
                    End If
                    '    47 WriteTagsThatStartWithDisableList (string array)
                    If htname.ContainsKey("GetTrendPointTagNames") Then
                        propertyIndex = CType(htname("GetTrendPointTagNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetTrendPointTagNames = values(propertyIndex)
                    End If
                    '    48 GetTrendPointTagNames (boolean)
                    If htname.ContainsKey("GetHistoryTagNames") Then
                        propertyIndex = CType(htname("GetHistoryTagNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetHistoryTagNames = values(propertyIndex)
                    End If
                    '    49 GetHistoryTagNames (boolean)
                    If htname.ContainsKey("TrendRealTimeDisableAll") Then
                        propertyIndex = CType(htname("TrendRealTimeDisableAll"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.TrendRealTimeDisableAll = values(propertyIndex)
                    End If
                    '    50 TrendRealTimeDisableAll (boolean)
                    If htname.ContainsKey("TrendRealTimeIncludeList") Then
                        propertyIndex = CType(htname("TrendRealTimeIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.TrendRealTimeIncludeList = values(propertyIndex)
                    End If
                    '    51 TrendRealTimeIncludeList (string array)
                    If htname.ContainsKey("TrendRealTimeDisableList") Then
                        propertyIndex = CType(htname("TrendRealTimeDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.TrendRealTimeDisableList = values(propertyIndex)
                    End If
                    '    52 TrendRealTimeDisableList (string array)
                    If htname.ContainsKey("TrendHistoryDisableAll") Then
                        propertyIndex = CType(htname("TrendHistoryDisableAll"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.TrendHistoryDisableAll = values(propertyIndex)
                    End If
                    '    53 TrendHistoryDisableAll (boolean)
                    If htname.ContainsKey("TrendHistoryIncludeList") Then
                        propertyIndex = CType(htname("TrendHistoryIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.TrendHistoryIncludeList = values(propertyIndex)
                    End If
                    '    54 TrendHistoryIncludeList (string array)
                    If htname.ContainsKey("TrendHistoryDisableList") Then
                        propertyIndex = CType(htname("TrendHistoryDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.TrendHistoryDisableList = values(propertyIndex)
                    End If
                    '    55 TrendHistoryDisableList (string array)
                    If htname.ContainsKey("GetDataLoggingGroupNames") Then
                        propertyIndex = CType(htname("GetDataLoggingGroupNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetDataLoggingGroupNames = values(propertyIndex)
                    End If
                    '    56 GetDataLoggingGroupNames (boolean)
                    If htname.ContainsKey("AddDataLoggingGroup") Then
                        propertyIndex = CType(htname("AddDataLoggingGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddDataLoggingGroup = values(propertyIndex)
                    End If
                    '    57 AddDataLoggingGroup (boolean)
                    If htname.ContainsKey("DeleteDataLoggingGroup") Then
                        propertyIndex = CType(htname("DeleteDataLoggingGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteDataLoggingGroup = values(propertyIndex)
                    End If
                    '    58 DeleteDataLoggingGroup (boolean)
                    If htname.ContainsKey("SetDataLoggingParameter") Then
                        propertyIndex = CType(htname("SetDataLoggingParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetDataLoggingParameter = values(propertyIndex)
                    End If
                    '    59 SetDataLoggingParameter (boolean)
                    If htname.ContainsKey("GetDataLoggingParameter") Then
                        propertyIndex = CType(htname("GetDataLoggingParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetDataLoggingParameter = values(propertyIndex)
                    End If
                    '    60 GetDataLoggingParameter (boolean)
                    If htname.ContainsKey("SaveDataLoggingConfiguration") Then
                        propertyIndex = CType(htname("SaveDataLoggingConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveDataLoggingConfiguration = values(propertyIndex)
                    End If
                    '    61 SaveDataLoggingConfiguration (boolean)
                    If htname.ContainsKey("LoadDataLoggingConfiguration") Then
                        propertyIndex = CType(htname("LoadDataLoggingConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadDataLoggingConfiguration = values(propertyIndex)
                    End If
                    '    62 LoadDataLoggingConfiguration (boolean)
                    If htname.ContainsKey("GetAlarmGroupNames") Then
                        propertyIndex = CType(htname("GetAlarmGroupNames"), Integer)
                        ' htname stores indexes as Object, so each read is unboxed with CType to
                        ' Integer before indexing values.
                        If values(propertyIndex) IsNot Nothing Then result.GetAlarmGroupNames = values(propertyIndex)
                    End If
                    '    63 GetAlarmGroupNames (boolean)
                    If htname.ContainsKey("AddAlarmsProgrammatically") Then
                        propertyIndex = CType(htname("AddAlarmsProgrammatically"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddAlarmsProgrammatically = values(propertyIndex)
                    End If
                    '    64 AddAlarmsProgrammatically (boolean)
                    If htname.ContainsKey("DeleteAlarms") Then
                        propertyIndex = CType(htname("DeleteAlarms"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteAlarms = values(propertyIndex)
                    End If
                    '    65 DeleteAlarms (boolean)
                    If htname.ContainsKey("AddAlarmComments") Then
                        propertyIndex = CType(htname("AddAlarmComments"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddAlarmComments = values(propertyIndex)
                    End If
                    '    66 AddAlarmComments (boolean)
                    If htname.ContainsKey("EditAlarmComments") Then
                        propertyIndex = CType(htname("EditAlarmComments"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.EditAlarmComments = values(propertyIndex)
                    End If
                    '    67 EditAlarmComments (boolean)
                    If htname.ContainsKey("AlarmAckMinPriority") Then
                        propertyIndex = CType(htname("AlarmAckMinPriority"), Integer)
                        ' Priority bounds are copied as reported, with no range or ordering check
                        ' here. For example, a min of 900 with a max of 100 would reach the client
                        ' unchanged.
                        If values(propertyIndex) IsNot Nothing Then result.AlarmAckMinPriority = values(propertyIndex)
                    End If
                    '    68 AlarmAckMinPriority (int)
                    If htname.ContainsKey("AlarmAckMaxPriority") Then
                        propertyIndex = CType(htname("AlarmAckMaxPriority"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmAckMaxPriority = values(propertyIndex)
                    End If
                    '    69 AlarmAckMaxPriority (int)
                    If htname.ContainsKey("AlarmAckGroupsDisableAll") Then
                        propertyIndex = CType(htname("AlarmAckGroupsDisableAll"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmAckGroupsDisableAll = values(propertyIndex)
                    End If
                    '    70 AlarmAckGroupsDisableAll (bool)
                    If htname.ContainsKey("AlarmAckGroupsIncludeList") Then
                        propertyIndex = CType(htname("AlarmAckGroupsIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmAckGroupsIncludeList = values(propertyIndex)
                    End If
                    '    71 AlarmAckGroupsIncludeList (string array)
                    If htname.ContainsKey("AlarmAckGroupsDisableList") Then
                        propertyIndex = CType(htname("AlarmAckGroupsDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmAckGroupsDisableList = values(propertyIndex)
                    End If
                    '    72 AlarmAckGroupsDisableList (string array)
                    If htname.ContainsKey("AlarmRealTimeMinPriority") Then
                        propertyIndex = CType(htname("AlarmRealTimeMinPriority"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmRealTimeMinPriority = values(propertyIndex)
                    End If
                    '    73 AlarmRealTimeMinPriority (int)
                    If htname.ContainsKey("AlarmRealTimeMaxPriority") Then
                        propertyIndex = CType(htname("AlarmRealTimeMaxPriority"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmRealTimeMaxPriority = values(propertyIndex)
                    End If
                    '    74 AlarmRealTimeMaxPriority (int)
                    If htname.ContainsKey("AlarmRealTimeGroupsDisableAll") Then
                        propertyIndex = CType(htname("AlarmRealTimeGroupsDisableAll"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmRealTimeGroupsDisableAll = values(propertyIndex)
                    End If
                    '    75 AlarmRealTimeGroupsDisableAll (bool)
                    If htname.ContainsKey("AlarmRealTimeGroupsIncludeList") Then
                        propertyIndex = CType(htname("AlarmRealTimeGroupsIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmRealTimeGroupsIncludeList = values(propertyIndex)
                    End If
                    '    76 AlarmRealTimeGroupsIncludeList (string array)
                    If htname.ContainsKey("AlarmRealTimeGroupsDisableList") Then
                        propertyIndex = CType(htname("AlarmRealTimeGroupsDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmRealTimeGroupsDisableList = values(propertyIndex)
                    End If
                    '    77 AlarmRealTimeGroupsDisableList (string array)
                    If htname.ContainsKey("AlarmHistoryMinPriority") Then
                        propertyIndex = CType(htname("AlarmHistoryMinPriority"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmHistoryMinPriority = values(propertyIndex)
                    End If
                    '    78 AlarmHistoryMinPriority (int)
                    If htname.ContainsKey("AlarmHistoryMaxPriority") Then
                        propertyIndex = CType(htname("AlarmHistoryMaxPriority"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmHistoryMaxPriority = values(propertyIndex)
                    End If
                    '    79 AlarmHistoryMaxPriority (int)
                    If htname.ContainsKey("AlarmHistoryGroupsDisableAll") Then
                        propertyIndex = CType(htname("AlarmHistoryGroupsDisableAll"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmHistoryGroupsDisableAll = values(propertyIndex)
                    End If
                    '    80 AlarmHistoryGroupsDisableAll (bool)
                    If htname.ContainsKey("AlarmHistoryGroupsIncludeList") Then
                        propertyIndex = CType(htname("AlarmHistoryGroupsIncludeList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmHistoryGroupsIncludeList = values(propertyIndex)
                    End If
                    '    81 AlarmHistoryGroupsIncludeList (string array)
                    If htname.ContainsKey("AlarmHistoryGroupsDisableList") Then
                        propertyIndex = CType(htname("AlarmHistoryGroupsDisableList"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AlarmHistoryGroupsDisableList = values(propertyIndex)
                    End If
                    '    82 AlarmHistoryGroupsDisableList (string array)
                    If htname.ContainsKey("GetAlarmLoggingGroupNames") Then
                        propertyIndex = CType(htname("GetAlarmLoggingGroupNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetAlarmLoggingGroupNames = values(propertyIndex)
                    End If
                    '    83 GetAlarmLoggingGroupNames (boolean)
                    If htname.ContainsKey("AddAlarmLoggingGroup") Then
                        propertyIndex = CType(htname("AddAlarmLoggingGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddAlarmLoggingGroup = values(propertyIndex)
                    End If
                    '    84 AddAlarmLoggingGroup (boolean)
                    If htname.ContainsKey("DeleteAlarmLoggingGroup") Then
                        propertyIndex = CType(htname("DeleteAlarmLoggingGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteAlarmLoggingGroup = values(propertyIndex)
                    End If
                    '    85 DeleteAlarmLoggingGroup (boolean)
                    If htname.ContainsKey("SetAlarmLoggingParameter") Then
                        propertyIndex = CType(htname("SetAlarmLoggingParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetAlarmLoggingParameter = values(propertyIndex)
                    End If
                    '    86 SetAlarmLoggingParameter (boolean)
                    If htname.ContainsKey("GetAlarmLoggingParameter") Then
                        propertyIndex = CType(htname("GetAlarmLoggingParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetAlarmLoggingParameter = values(propertyIndex)
                    End If
                    '    87 GetAlarmLoggingParameter (boolean)
                    If htname.ContainsKey("SaveAlarmLoggingConfiguration") Then
                        propertyIndex = CType(htname("SaveAlarmLoggingConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveAlarmLoggingConfiguration = values(propertyIndex)
                    End If
                    '    88 SaveAlarmLoggingConfiguration (boolean)
                    If htname.ContainsKey("LoadAlarmLoggingConfiguration") Then
                        propertyIndex = CType(htname("LoadAlarmLoggingConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadAlarmLoggingConfiguration = values(propertyIndex)
                    End If
                    '    89 LoadAlarmLoggingConfiguration (boolean)
                    If htname.ContainsKey("GetAlarmNotificationGroupNames") Then
                        propertyIndex = CType(htname("GetAlarmNotificationGroupNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetAlarmNotificationGroupNames = values(propertyIndex)
                    End If
                    '    90 GetAlarmNotificationGroupNames (boolean)
                    If htname.ContainsKey("AddAlarmNotificationGroup") Then
                        propertyIndex = CType(htname("AddAlarmNotificationGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddAlarmNotificationGroup = values(propertyIndex)
                    End If
                    '    91 AddAlarmNotificationGroup (boolean)
                    If htname.ContainsKey("DeleteAlarmNotificationGroup") Then
                        propertyIndex = CType(htname("DeleteAlarmNotificationGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteAlarmNotificationGroup = values(propertyIndex)
                    End If
                    '    92 DeleteAlarmNotificationGroup (boolean)
                    If htname.ContainsKey("SetAlarmNotificationParameter") Then
                        propertyIndex = CType(htname("SetAlarmNotificationParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetAlarmNotificationParameter = values(propertyIndex)
                    End If
                    '    93 SetAlarmNotificationParameter (boolean)
                    If htname.ContainsKey("GetAlarmNotificationParameter") Then
                        propertyIndex = CType(htname("GetAlarmNotificationParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetAlarmNotificationParameter = values(propertyIndex)
                    End If
                    '    94 GetAlarmNotificationParameter (boolean)
                    If htname.ContainsKey("SaveAlarmNotificationConfiguration") Then
                        propertyIndex = CType(htname("SaveAlarmNotificationConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveAlarmNotificationConfiguration = values(propertyIndex)
                    End If
                    '    95 SaveAlarmNotificationConfiguration (boolean)
                    If htname.ContainsKey("LoadAlarmNotificationConfiguration") Then
                        propertyIndex = CType(htname("LoadAlarmNotificationConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadAlarmNotificationConfiguration = values(propertyIndex)
                    End If
                    '    96 LoadAlarmNotificationConfiguration (boolean)
                    If htname.ContainsKey("DashboardAccessLevel") Then
                        propertyIndex = CType(htname("DashboardAccessLevel"), Integer)
                        ' Adding a new permission needs its own block keyed by the exact engine
                        ' column name. A misspelt key leaves the property at its default without
                        ' any error, because ContainsKey simply returns False.
                        If values(propertyIndex) IsNot Nothing Then result.DashboardAccessLevel = values(propertyIndex)
                    End If
                    '    97 DashboardAccessLevel (boolean)
                    If htname.ContainsKey("GetReportNames") Then
                        propertyIndex = CType(htname("GetReportNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetReportNames = values(propertyIndex)
                    End If
                    '    98 GetReportNames (boolean)
                    If htname.ContainsKey("AddReport") Then
                        propertyIndex = CType(htname("AddReport"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddReport = values(propertyIndex)
                    End If
                    '    99 AddReport (boolean)
                    If htname.ContainsKey("DeleteReport") Then
                        propertyIndex = CType(htname("DeleteReport"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteReport = values(propertyIndex)
                    End If
                    '    100 DeleteReport (boolean)
                    If htname.ContainsKey("SetReportParameter") Then
                        propertyIndex = CType(htname("SetReportParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetReportParameter = values(propertyIndex)
                    End If
                    '    101 SetReportParameter (boolean)
                    If htname.ContainsKey("GetReportParameter") Then
                        propertyIndex = CType(htname("GetReportParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetReportParameter = values(propertyIndex)
                    End If
                    '    102 GetReportParameter (boolean)
                    If htname.ContainsKey("SaveReportConfiguration") Then
                        propertyIndex = CType(htname("SaveReportConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveReportConfiguration = values(propertyIndex)
                    End If
                    '    103 SaveReportConfiguration (boolean)
                    If htname.ContainsKey("LoadReportConfiguration") Then
                        propertyIndex = CType(htname("LoadReportConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadReportConfiguration = values(propertyIndex)
                    End If
                    '    104 LoadReportConfiguration (boolean)
                    If htname.ContainsKey("GetRecipeNames") Then
                        propertyIndex = CType(htname("GetRecipeNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetRecipeNames = values(propertyIndex)
                    End If
                    '    105 GetRecipeNames (boolean)
                    If htname.ContainsKey("AddRecipe") Then
                        propertyIndex = CType(htname("AddRecipe"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddRecipe = values(propertyIndex)
                    End If
                    '    106 AddRecipe (boolean)
                    If htname.ContainsKey("DeleteRecipe") Then
                        propertyIndex = CType(htname("DeleteRecipe"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteRecipe = values(propertyIndex)
                    End If
                    '    107 DeleteRecipe (boolean)
                    If htname.ContainsKey("SetRecipeParameter") Then
                        propertyIndex = CType(htname("SetRecipeParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetRecipeParameter = values(propertyIndex)
                    End If
                    '    108 SetRecipeParameter (boolean)
                    If htname.ContainsKey("GetRecipeParameter") Then
                        propertyIndex = CType(htname("GetRecipeParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetRecipeParameter = values(propertyIndex)
                    End If
                    '    109 GetRecipeParameter (boolean)
                    If htname.ContainsKey("SaveRecipeConfiguration") Then
                        propertyIndex = CType(htname("SaveRecipeConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveRecipeConfiguration = values(propertyIndex)
                    End If
                    '    110 SaveRecipeConfiguration (boolean)
                    If htname.ContainsKey("LoadRecipeConfiguration") Then
                        propertyIndex = CType(htname("LoadRecipeConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadRecipeConfiguration = values(propertyIndex)
                    End If
                    '    111 LoadRecipeConfiguration (boolean)
                    If htname.ContainsKey("GetDataRouteGroupNames") Then
                        propertyIndex = CType(htname("GetDataRouteGroupNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetDataRouteGroupNames = values(propertyIndex)
                    End If
                    '    112 GetDataRouteGroupNames (boolean)
                    If htname.ContainsKey("AddDataRouteGroup") Then
                        propertyIndex = CType(htname("AddDataRouteGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddDataRouteGroup = values(propertyIndex)
                    End If
                    '    113 AddDataRouteGroup (boolean)
                    If htname.ContainsKey("DeleteDataRouteGroup") Then
                        propertyIndex = CType(htname("DeleteDataRouteGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteDataRouteGroup = values(propertyIndex)
                    End If
                    '    114 DeleteDataRouteGroup (boolean)
                    If htname.ContainsKey("SetDataRouteParameter") Then
                        propertyIndex = CType(htname("SetDataRouteParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetDataRouteParameter = values(propertyIndex)
                    End If
                    '    115 SetDataRouteParameter (boolean)
                    If htname.ContainsKey("GetDataRouteParameter") Then
                        propertyIndex = CType(htname("GetDataRouteParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetDataRouteParameter = values(propertyIndex)
                    End If
                    '    116 GetDataRouteParameter (boolean)
                    If htname.ContainsKey("SaveDataRouteConfiguration") Then
                        propertyIndex = CType(htname("SaveDataRouteConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveDataRouteConfiguration = values(propertyIndex)
                    End If
                    '    117 SaveDataRouteConfiguration (boolean)
                    If htname.ContainsKey("LoadDataRouteConfiguration") Then
                        propertyIndex = CType(htname("LoadDataRouteConfiguration"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadDataRouteConfiguration = values(propertyIndex)
                    End If
                    '    118 LoadDataRouteConfiguration (boolean)
                    If htname.ContainsKey("GetUDPBroadcastIPAddresses") Then
                        propertyIndex = CType(htname("GetUDPBroadcastIPAddresses"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetUDPBroadcastIPAddresses = values(propertyIndex)
                    End If
                    '    119 GetUDPBroadcastIPAddresses (boolean)
                    If htname.ContainsKey("AddUDPBroadcastIPAddress") Then
                        propertyIndex = CType(htname("AddUDPBroadcastIPAddress"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddUDPBroadcastIPAddress = values(propertyIndex)
                    End If
                    '    120 AddUDPBroadcastIPAddress (boolean)
                    If htname.ContainsKey("DeleteUDPBroadcastIPAddress") Then
                        propertyIndex = CType(htname("DeleteUDPBroadcastIPAddress"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteUDPBroadcastIPAddress = values(propertyIndex)
                    End If
                    '    121 DeleteUDPBroadcastIPAddress (boolean)
                    If htname.ContainsKey("SetUDPBroadcastParameters") Then
                        propertyIndex = CType(htname("SetUDPBroadcastParameters"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetUDPBroadcastParameters = values(propertyIndex)
                    End If
                    '    122 SetUDPBroadcastParameters (boolean)
                    If htname.ContainsKey("GetUDPBroadcastParameters") Then
                        propertyIndex = CType(htname("GetUDPBroadcastParameters"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetUDPBroadcastParameters = values(propertyIndex)
                    End If
                    '    123 GetUDPBroadcastParameters (boolean)
                    If htname.ContainsKey("SaveUDPBroadcast") Then
                        propertyIndex = CType(htname("SaveUDPBroadcast"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveUDPBroadcast = values(propertyIndex)
                    End If
                    '    124 SaveUDPBroadcast (boolean)
                    If htname.ContainsKey("LoadUDPBroadcast") Then
                        propertyIndex = CType(htname("LoadUDPBroadcast"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadUDPBroadcast = values(propertyIndex)
                    End If
                    '    125 LoadUDPBroadcast (boolean)
                    If htname.ContainsKey("AddRemoteSCADAHostServers") Then
                        propertyIndex = CType(htname("AddRemoteSCADAHostServers"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddRemoteSCADAHostServers = values(propertyIndex)
                    End If
                    '    126 AddRemoteSCADAHostServers (boolean)
                    If htname.ContainsKey("DeleteRemoteSCADAHostServers") Then
                        propertyIndex = CType(htname("DeleteRemoteSCADAHostServers"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.DeleteRemoteSCADAHostServers = values(propertyIndex)
                    End If
                    '    127 DeleteRemoteSCADAHostServers (boolean)
                    If htname.ContainsKey("SetRemoteSCADAHostServers") Then
                        propertyIndex = CType(htname("SetRemoteSCADAHostServers"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetRemoteSCADAHostServers = values(propertyIndex)
                    End If
                    '    128 SetRemoteSCADAHostServers (boolean)
                    If htname.ContainsKey("GetRemoteSCADAHostServers") Then
                        propertyIndex = CType(htname("GetRemoteSCADAHostServers"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetRemoteSCADAHostServers = values(propertyIndex)
                    End If
                    '    129 GetRemoteSCADAHostServers (boolean)
                    If htname.ContainsKey("SaveRemoteSCADAHostServers") Then
                        propertyIndex = CType(htname("SaveRemoteSCADAHostServers"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveRemoteSCADAHostServers = values(propertyIndex)
                    End If
                    '    130 SaveRemoteSCADAHostServers (boolean)
                    If htname.ContainsKey("LoadRemoteSCADAHostServers") Then
                        propertyIndex = CType(htname("LoadRemoteSCADAHostServers"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadRemoteSCADAHostServers = values(propertyIndex)
                    End If
                    '    131 LoadRemoteSCADAHostServers (boolean)
                    If htname.ContainsKey("GetSecurityGroupNames") Then
                        propertyIndex = CType(htname("GetSecurityGroupNames"), Integer)
                        ' Permissions over security groups and users are read like any other
                        ' column. Nothing in this loop treats them differently from tag or driver
                        ' rights.
                        If values(propertyIndex) IsNot Nothing Then result.GetSecurityGroupNames = values(propertyIndex)
                    End If
                    '    132 GetSecurityGroupNames (boolean)
                    If htname.ContainsKey("AddSecurityGroup") Then
                        propertyIndex = CType(htname("AddSecurityGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddSecurityGroup = values(propertyIndex)
                    End If
                    '    133 AddSecurityGroup (boolean)
                    If htname.ContainsKey("RemoveSecurityGroup") Then
                        propertyIndex = CType(htname("RemoveSecurityGroup"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.RemoveSecurityGroup = values(propertyIndex)
                    End If
                    '    134 RemoveSecurityGroup (boolean)
                    If htname.ContainsKey("SetSecurityParameter") Then
                        propertyIndex = CType(htname("SetSecurityParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetSecurityParameter = values(propertyIndex)
                    End If
                    '    135 SetSecurityParameter (boolean)
                    If htname.ContainsKey("GetSecurityParameter") Then
                        propertyIndex = CType(htname("GetSecurityParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetSecurityParameter = values(propertyIndex)
                    End If
                    '    136 GetSecurityParameter (boolean)
                    If htname.ContainsKey("GetSecurityUserNames") Then
                        propertyIndex = CType(htname("GetSecurityUserNames"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetSecurityUserNames = values(propertyIndex)
                    End If
                    '    137 GetSecurityUserNames (boolean)
                    If htname.ContainsKey("AddUser") Then
                        propertyIndex = CType(htname("AddUser"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.AddUser = values(propertyIndex)
                    End If
                    '    138 AddUser (boolean)
                    If htname.ContainsKey("RemoveUser") Then
                        propertyIndex = CType(htname("RemoveUser"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.RemoveUser = values(propertyIndex)
                    End If
                    '    139 RemoveUser (boolean)
                    If htname.ContainsKey("SetUserParameter") Then
                        propertyIndex = CType(htname("SetUserParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetUserParameter = values(propertyIndex)
                    End If
                    '    140 SetUserParameter (boolean)
                    If htname.ContainsKey("GetUserParameter") Then
                        propertyIndex = CType(htname("GetUserParameter"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetUserParameter = values(propertyIndex)
                    End If
                    '    141 GetUserParameter (boolean)
                    If htname.ContainsKey("SaveSecurity") Then
                        propertyIndex = CType(htname("SaveSecurity"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveSecurity = values(propertyIndex)
                    End If
                    '    142 SaveSecurity (boolean)
                    If htname.ContainsKey("LoadSecurity") Then
                        propertyIndex = CType(htname("LoadSecurity"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.LoadSecurity = values(propertyIndex)
                    End If
                    '    143 LoadSecurity (boolean)
                    If htname.ContainsKey("SetOptions") Then
                        propertyIndex = CType(htname("SetOptions"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SetOptions = values(propertyIndex)
                    End If
                    '    144 SetOptions (boolean)
                    If htname.ContainsKey("GetOptions") Then
                        propertyIndex = CType(htname("GetOptions"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.GetOptions = values(propertyIndex)
                    End If
                    '    145 GetOptions (boolean)
                    If htname.ContainsKey("SaveOptions") Then
                        propertyIndex = CType(htname("SaveOptions"), Integer)
                        If values(propertyIndex) IsNot Nothing Then result.SaveOptions = values(propertyIndex)
                    End If
                    '    146 SaveOptions (boolean)
                    If htname.ContainsKey("LoadOptions") Then
                        propertyIndex = CType(htname("LoadOptions"), Integer)
                        ' Last column. The finished object is then added to securities, one entry
                        ' per successful group, in the order the engine returned them.
                        If values(propertyIndex) IsNot Nothing Then result.LoadOptions = values(propertyIndex)
                    End If
                    ' 147 LoadOptions (boolean)

                    securities.Add(result)

                End If

            Next

            ' An all-groups read returns the list even when it is empty. A named read returns 404
            ' when its single group did not report Success, and otherwise returns that one object
            ' rather than a list.
            If GetAllGroups Then
                Return New ObjectResult(securities)
            ElseIf securities.Count = 0 Then
                Return New NotFoundResult
            Else
                Return New ObjectResult(securities(0))
            End If

        Else

            ' On failure, slot 1 holds the engine's message. MapEngineError, called with True, may
            ' turn it into an HTTP result. When it returns Nothing, the message is thrown as a
            ' plain Exception.
            Dim msg = CType(module_result(1), String)
            Dim result = RESTServiceModule.MapEngineError(msg, True)
            If result IsNot Nothing Then Return result
            Throw New Exception(msg)
        End If


    End Function

#Region "CSV"
    ''' <summary>
    ''' Writes the engine's CSV output for security groups into files beside path, using only the
    ''' local engine. A blank path is raised as RESTNetworkException before any engine call.
    ''' </summary>
    Public Shared Function ExportCSVSecurityToFile(ByVal session As WebRESTSession, ByVal path As String) As IActionResult
        If String.IsNullOrWhiteSpace(path) Then Throw New RESTNetworkException
        Dim moduleResult As Object = FENREVELSecurity.SecureGetCSVSecurityStrings(session.Username, session.CryptPassword, SEC_BASE, False)

        ' A String array reply is the failure shape, and its second element carries the message,
        ' which is checked for a 401. Any other failure is raised as a network error. This test
        ' must come before the Object array test, because a String array also casts to Object()
        ' through array covariance.
        Dim errorResult = TryCast(moduleResult, String())
        If errorResult IsNot Nothing Then
            If errorResult.Length > 1 AndAlso errorResult(1).Contains("Invalid Security Access") Then
                Return New UnauthorizedResult
            Else
                Throw New RESTNetworkException
            End If
        End If

        ' The success shape is an Object array with at least three slots. Slot 1 holds the file
        ' names, and slot 2 holds one array of lines per name at the same index.
        Dim arr = TryCast(moduleResult, Object())
        If arr Is Nothing OrElse arr.Length < 3 Then Throw New RESTNetworkException
        Dim names = TryCast(arr(1), String())
        Dim contents = TryCast(arr(2), Object())
        If names Is Nothing OrElse contents Is Nothing Then Throw New RESTNetworkException

        ' Output goes into path's directory under its base name, with path's own extension
        ' dropped. For example, "C:\out\sec.csv" gives directory "C:\out" and base "sec". A path
        ' with no directory part gives an empty directory, so the files land relative to the
        ' current directory.
        Dim directory = System.IO.Path.GetDirectoryName(path)
        Dim filename = System.IO.Path.GetFileNameWithoutExtension(path)

        Dim filesExported As New List(Of String)
        For i = 0 To names.Length - 1
            ' The first SEC_BASE.Length characters of each returned name are cut off, and the rest
            ' is appended to the base name. For example, a returned "Security_Users.csv" with base
            ' "sec" writes "C:\out\sec_Users.csv". A returned name shorter than 8 characters makes
            ' Substring throw.
            Dim splitAt = names(i).Substring(SEC_BASE.Length)
            Dim file = System.IO.Path.Combine(directory, filename & splitAt)
            ' WriteAllLines creates or overwrites each file. contents(i) must be a String array,
            ' or CType throws partway through and leaves the files already written in place.
            System.IO.File.WriteAllLines(file, CType(contents(i), String()))
            filesExported.Add(System.IO.Path.GetFileName(file))
        Next

        ' The message reports how many files were written and the directory they went to, for
        ' example "2 file(s) written to C:\out". The file names themselves are collected but not
        ' returned.
        Return New ObjectResult(New Messages.Response With {.status = "OK", .messages = New List(Of String)({filesExported.Count & " file(s) written to " & directory})})
    End Function

    ''' <summary>
    ''' The reverse of the export: reads path plus every sibling named base_*.csv in the same
    ''' directory, so "C:\in\sec.csv" also loads "C:\in\sec_Users.csv". A blank or nonexistent path
    ''' is raised as RESTNetworkException.
    ''' </summary>
    Public Shared Function ImportCSVSecurityFromFile(ByVal session As WebRESTSession, ByVal path As String) As IActionResult
        If String.IsNullOrWhiteSpace(path) OrElse Not System.IO.File.Exists(path) Then Throw New RESTNetworkException
        Dim directory = System.IO.Path.GetDirectoryName(path)
        Dim filename = System.IO.Path.GetFileNameWithoutExtension(path)

        Dim loadedNames As New List(Of String)
        Dim loadedContents As New List(Of Object)
        ' The main file goes in first, at index 0. The name and content lists are filled in step,
        ' so each full path lines up with its lines at the same index.
        loadedNames.Add(path)
        loadedContents.Add(System.IO.File.ReadAllLines(path))

        ' Siblings are added in the order Directory.GetFiles returns them, which the library does
        ' not guarantee. The main file matches the pattern only if its own name contains an
        ' underscore after the base.
        For Each file In System.IO.Directory.GetFiles(directory, filename & "_*.csv")
            loadedNames.Add(file)
            loadedContents.Add(System.IO.File.ReadAllLines(file))
        Next

        ' The full paths, the constant 2 and the line arrays are handed to the engine's import.
        ' Turning its reply into an HTTP result is left to
        ' UDPBroadcastControllerCore.CSVImportResult.
        Return UDPBroadcastControllerCore.CSVImportResult(FENREVELSecurity.SecureCSVImportSecurities(session.Username, session.CryptPassword, loadedNames.ToArray, 2, loadedContents.ToArray))
    End Function
#End Region

End Class
End Namespace
