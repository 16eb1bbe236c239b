' Carries out the user create, update, delete and query work that UsersController forwards, and
' each method first answers an empty session username with 401. Every operation runs either
' locally through OASUsers, saving the security configuration after a local success, or, when
' networknode or ldc is set, remotely through RESTServiceModule.GetLDCData under the same
' operation name. Writes send a user as the parallel name and value arrays from GetNamesAndValues
' and get back a string array of status then message. Queries map the returned rows back into
' Users by column name. Engine message text decides between 401, 404 and a Response with status
' ERROR.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class UsersControllerCore

	''' <summary>
	''' Create multiple users.
	''' </summary>
    Public Shared Function CreateGroups(session As WebRESTSession, groups As List(Of Users), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' In VB string comparison, Nothing and an empty string both match here, so either one
        ' yields 401 before the list is touched.
        If session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        Dim group As Users
        Dim failures As New List(Of String)
        Dim result As Response

        ' An empty list is still returned as an ObjectResult, so the HTTP status is not set to an
        ' error here and the client must read ERROR in the body.
        If groups.Count < 1 Then
            result = New Response
            result.status = "ERROR"
            result.messages = New List(Of String)({"NO USERS DEFINED"})

            Return New ObjectResult(result)
        End If

        For Each group In groups
            ' The names and values are read before the username check, so GetNamesAndValues runs
            ' for nameless entries too. Index 0 holds the field names and index 1 the matching
            ' values.
            Dim t_rs = group.GetNamesAndValues
            Dim t_names() As String = DirectCast(t_rs(0), String())
            Dim t_values() As Object = DirectCast(t_rs(1), Object())
            Dim LocVars() As String
            If group.UserName IsNot Nothing Then
                Dim t_name = group.UserName

                Dim t_ag As String() = Nothing
                ' Both query values must be blank for a local call. If either one is set, the
                ' request takes the remote path, where the leading 1 is passed through as the
                ' first argument.
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    t_ag = OASUsers.SecureAddUser(session.Username, session.CryptPassword, t_name)
                Else
                    t_ag = DirectCast(RESTServiceModule.GetLDCData("SecureAddUser", New Object() {1, session.Username, session.CryptPassword, t_name}, networknode, ldc), String())
                End If

                ' A null reply aborts the whole batch with RESTNetworkException, and users handled
                ' earlier in the loop keep whatever the engine already applied.
                If t_ag Is Nothing Then
                    Throw New RESTNetworkException()
                End If

                ' When the add fails, its message is recorded under the name and the field write
                ' is skipped for that user.
                If t_ag(0) <> "Success" Then
                    failures.Add($"{t_name} {t_ag(1)}")
                Else
                    If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                        ' Fields are written only after the user exists. A failure here leaves the
                        ' added user in place and is reported under its name. The local path saves
                        ' the security configuration only on success, and the remote path saves
                        ' nothing here.
                        LocVars = OASUsers.SecureSetUser_Parameter_Values(session.Username, session.CryptPassword, t_names, t_values, t_name, 2)
                        If LocVars IsNot Nothing AndAlso LocVars(0) = "Success" Then
                            OASSecurity.localSaveSecurityConfiguration()
                        End If
                    Else
                        LocVars = DirectCast(RESTServiceModule.GetLDCData("SecureSetUser_Parameter_Values", New Object() {1, session.Username, session.CryptPassword, t_names, t_values, t_name}, networknode, ldc), String())
                    End If

                    If LocVars Is Nothing Then
                        Throw New RESTNetworkException()
                    End If

                    If LocVars(0) <> "Success" Then
                        failures.Add($"{t_name} {LocVars(1)}")
                    End If
                End If
            Else
                failures.Add("Create user failed, name was not specified.")
            End If
        Next

        result = New Response
        result.status = "OK"
        result.messages = New List(Of String)({"CREATE COMPLETE"})

        ' Failures are scanned in list order, and each entry is tested for the access text before
        ' the not-found text, so the first match decides. With failures {"u1 ... not found.", "u2
        ' Invalid Security Access ..."} the result is 404, even though a later user was refused
        ' access. Any match discards the other messages and any successes.
        If failures.Count > 0 Then
            For Each fail In failures
                If fail.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                End If
                If fail.Contains("not found.") Then
                    Return New NotFoundResult()
                End If
            Next
            ' With no 401 or 404 match, all collected messages replace CREATE COMPLETE, still
            ' inside an ObjectResult.
            result.status = "ERROR"
            result.messages = failures
        End If

        Return New ObjectResult(result)
    End Function

	''' <summary>
	''' Create a user.
	''' </summary>
    Public Shared Function CreateGroup(session As WebRESTSession, name As String, group As Users, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        If session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        Dim LocVars() As String
        Dim ruri As String

        If group Is Nothing Then
            Dim result = New Response
            result.status = "ERROR"
            result.messages = New List(Of String)({"USER NOT DEFINED"})

            Return New ObjectResult(result)
        Else
            ' A route name overrides the body's UserName and is written back into it, so the later
            ' field write carries the same name. Without a route name, the body's UserName is used
            ' as it is.
            If name Is Nothing Then
                ruri = group.UserName
            Else
                ruri = name
                group.UserName = name
            End If
        End If

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            LocVars = OASUsers.SecureAddUser(session.Username, session.CryptPassword, ruri)
        Else
            LocVars = DirectCast(RESTServiceModule.GetLDCData("SecureAddUser", New Object() {1, session.Username, session.CryptPassword, ruri}, networknode, ldc), String())
        End If

        If LocVars Is Nothing Then
            Throw New RESTNetworkException()
        End If

        ' Fields are written only when the add succeeded. Otherwise LocVars still holds the add
        ' reply and falls through to the same handling below, so one block reports a failure from
        ' either step.
        If LocVars(0) = "Success" Then
            Dim rs = group.GetNamesAndValues
            Dim t_names = DirectCast(rs(0), String())
            Dim t_values = DirectCast(rs(1), Object())
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                LocVars = OASUsers.SecureSetUser_Parameter_Values(session.Username, session.CryptPassword, t_names, t_values, ruri, 2)
                If LocVars IsNot Nothing AndAlso LocVars(0) = "Success" Then
                    OASSecurity.localSaveSecurityConfiguration()
                End If
            Else
                LocVars = DirectCast(RESTServiceModule.GetLDCData("SecureSetUser_Parameter_Values", New Object() {1, session.Username, session.CryptPassword, t_names, t_values, ruri}, networknode, ldc), String())
            End If
        End If

        Dim responses As Response = New Response
        responses.status = "OK"
        responses.messages = New List(Of String)({"CREATE COMPLETE"})

        ' LocVars holds whichever reply ran last, the add or the field write. A local field write
        ' that returned Nothing is caught here.
        If LocVars Is Nothing Then
            Throw New RESTNetworkException()
        End If

        If LocVars(0) <> "Success" Then
            Dim exception As String = LocVars(1)

            ' Messages are matched by substring, and the access text is tested first, so a message
            ' containing both texts gives 401.
            If exception.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            End If

            If exception.Contains("not found.") Then
                Return New NotFoundResult()
            End If

            responses.status = "ERROR"
            responses.messages = New List(Of String)({exception})
        End If

        Return New ObjectResult(responses)
    End Function

	''' <summary>
	''' Update multiple users.
	''' </summary>
    Public Shared Function UpdateGroups(session As WebRESTSession, groups As List(Of Users), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        If session.Username = "" Then
            Return New UnauthorizedResult()
        End If
        Dim group As Users
        Dim failures As New List(Of String)
        Dim result As Response

        If groups.Count < 1 Then
            result = New Response
            result.status = "ERROR"
            result.messages = New List(Of String)({"NO USERS DEFINED"})

            Return New ObjectResult(result)
        End If

        For Each group In groups
            ' Unlike the create loop, no add is attempted, so each named entry goes straight to
            ' the field write. Entries without a UserName are recorded as failures without any
            ' call.
            If group.UserName IsNot Nothing Then
                Dim t_rs = group.GetNamesAndValues
                Dim t_names() As String = DirectCast(t_rs(0), String())
                Dim t_values() As Object = DirectCast(t_rs(1), Object())
                Dim t_name = group.UserName
                Dim LocVars() As String
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    LocVars = OASUsers.SecureSetUser_Parameter_Values(session.Username, session.CryptPassword, t_names, t_values, t_name, 2)
                    If LocVars IsNot Nothing AndAlso LocVars(0) = "Success" Then
                        OASSecurity.localSaveSecurityConfiguration()
                    End If
                Else
                    LocVars = DirectCast(RESTServiceModule.GetLDCData("SecureSetUser_Parameter_Values", New Object() {1, session.Username, session.CryptPassword, t_names, t_values, t_name}, networknode, ldc), String())
                End If
                If LocVars Is Nothing Then
                    Throw New RESTNetworkException()
                End If
                If LocVars(0) <> "Success" Then
                    failures.Add($"{t_name} {LocVars(1)}")
                End If
            Else
                failures.Add("Update user failed, name was not specified.")
            End If
        Next

        result = New Response
        result.status = "OK"
        result.messages = New List(Of String)({"UPDATE COMPLETE"})

        ' The same first-match rule as CreateGroups applies: one 401 or 404 match anywhere in the
        ' failures hides every other result.
        If failures.Count > 0 Then
            For Each fail In failures
                If fail.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                End If
                If fail.Contains("not found.") Then
                    Return New NotFoundResult()
                End If
            Next
            result.status = "ERROR"
            result.messages = failures
        End If

        Return New ObjectResult(result)
    End Function

	''' <summary>
	''' Update a user.
	''' </summary>
    Public Shared Function UpdateGroup(session As WebRESTSession, name As String, group As Users, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        If session.Username = "" Then
            Return New UnauthorizedResult()
        End If

        Dim LocVars() As String
        Dim t_Name As String

        If group Is Nothing Then
            Dim result = New Response
            result.status = "ERROR"
            result.messages = New List(Of String)({"USER NOT DEFINED"})

            Return New ObjectResult(result)
        Else
            ' As in CreateGroup, a route name takes precedence and is copied into the body before
            ' the names and values are taken, so the written UserName field matches the target.
            If name Is Nothing Then
                t_Name = group.UserName
            Else
                t_Name = name
                group.UserName = name
            End If
        End If

        Dim t_rs = group.GetNamesAndValues
        Dim t_names() As String = DirectCast(t_rs(0), String())
        Dim t_values() As Object = DirectCast(t_rs(1), Object())

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            LocVars = OASUsers.SecureSetUser_Parameter_Values(session.Username, session.CryptPassword, t_names, t_values, t_Name, 2)
            If LocVars IsNot Nothing AndAlso LocVars(0) = "Success" Then
                OASSecurity.localSaveSecurityConfiguration()
            End If
        Else
            LocVars = DirectCast(RESTServiceModule.GetLDCData("SecureSetUser_Parameter_Values", New Object() {1, session.Username, session.CryptPassword, t_names, t_values, t_Name}, networknode, ldc), String())
        End If

        Dim responses As Response = New Response
        responses.status = "OK"
        responses.messages = New List(Of String)({"UPDATE COMPLETE"})

        ' A Nothing reply from either path throws here, before any result is returned.
        If LocVars Is Nothing Then
            Throw New RESTNetworkException()
        End If

        If LocVars(0) <> "Success" Then
            Dim exception As String = LocVars(1)
            If exception.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            End If
            If exception.Contains("not found.") Then
                Return New NotFoundResult()
            End If
            responses.status = "ERROR"
            responses.messages = New List(Of String)({exception})
        End If

        Return New ObjectResult(responses)
    End Function

	''' <summary>
	''' Delete a user.
	''' </summary>
    Public Shared Function DeleteGroup(session As WebRESTSession, name As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        If session.Username = "" Then
            Return New UnauthorizedResult()
        End If
        Dim LocVars() As String

        Dim GroupName = name

        ' The local path passes GroupName and the remote path passes name, and both hold the same
        ' route value.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' Unlike the writes, a local delete is not followed by a save of the security
            ' configuration in this method.
            LocVars = OASUsers.SecureRemoveUser(session.Username, session.CryptPassword, GroupName)
        Else
            LocVars = DirectCast(RESTServiceModule.GetLDCData("SecureRemoveUser", New Object() {1, session.Username, session.CryptPassword, name}, networknode, ldc), String())
        End If

        Dim responses As Response = New Response
        responses.status = "OK"
        responses.messages = New List(Of String)({"DELETE COMPLETE"})

        If LocVars Is Nothing Then
            Throw New RESTNetworkException()
        End If

        If LocVars(0) <> "Success" Then
            Dim exception As String = LocVars(1)

            If exception.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            End If

            ' Delete tests for "does not exist" rather than the "not found." text the write
            ' methods test, so a 404 here depends on that wording.
            If exception.Contains("does not exist") Then
                Return New NotFoundResult()
            End If

            responses.status = "ERROR"
            responses.messages = New List(Of String)({exception})
        End If

        Return New ObjectResult(responses)
    End Function

    ''' <summary>
    ''' Serves both single and list queries: GetAllGroups True with an empty name fetches every
    ''' user, and False fetches only name. The credentials arrive as separate strings rather than a
    ''' session, but an empty un still yields 401.
    ''' </summary>
    Public Shared Function GetGroupProperties(un As String, cryptpassword As String, GetAllGroups As Boolean, name As String, networknode As String, ldc As String) As IActionResult
        If un = "" Then
            Return New UnauthorizedResult()
        End If
        Dim t_ag As Object()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            t_ag = OASUsers.SecureGetUsersProperties(un, cryptpassword, name, GetAllGroups)
        Else
            t_ag = RESTServiceModule.GetLDCData("SecureGetUsersProperties", New Object() {1, un, cryptpassword, name, GetAllGroups}, networknode, ldc)
        End If

        ' The reply must hold a status and at least one more element. A null or shorter reply is
        ' treated as a network failure.
        If t_ag Is Nothing OrElse t_ag.Length < 2 Then
            Throw New RESTNetworkException()
        End If

        If CStr(t_ag(0)) = "Success" Then
            Dim userlist As New List(Of Messages.Users)
			' On success, element 1 is the column header array and element 2 holds the data. That
			' data is an array of rows when all users were requested and a single row otherwise,
			' which is wrapped into a one-element array so one loop handles both shapes.
			Dim headerdataset() As String = DirectCast(t_ag(1), String())
            Dim alldatavalue() As Object

			If GetAllGroups = True Then
				alldatavalue = DirectCast(t_ag(2), Object())
			Else
				ReDim alldatavalue(0)
				alldatavalue(0) = t_ag(2)
			End If

			Dim datavalues() As Object
            Dim headerdata As New Dictionary(Of String, Object)
            Dim index As Integer

            ' Builds a map from column name to position, skipping blank names and keeping the
            ' first position when a name repeats. For headers {"Status","Name","SecurityGroup"},
            ' the map is Name to 1 and SecurityGroup to 2.
            For index = 0 To headerdataset.GetLength(0) - 1
                If headerdataset(index) <> "" AndAlso Not headerdata.ContainsKey(headerdataset(index)) Then
                    headerdata.Add(headerdataset(index), index)
                End If

            Next
            ' A row is kept only when its element 0 reads "Success", and other rows are dropped
            ' without notice. With the map above, the row {"Success","u1","Admins"} becomes a
            ' Users with UserName u1 and SecurityGroup Admins.
            For Each datavalues In alldatavalue
                If CStr(datavalues(0)) = "Success" Then
                    Dim group As New Messages.Users

                    If headerdata.ContainsKey("Name") Then
                        index = CInt(headerdata("Name"))
                        If datavalues(index) IsNot Nothing Then group.UserName = CStr(datavalues(index))
                    End If
                    ' UserName is read after Name, so when both columns are present and set, the
                    ' UserName column wins.
                    If headerdata.ContainsKey("UserName") Then
                        index = CInt(headerdata("UserName"))
                        If datavalues(index) IsNot Nothing Then group.UserName = CStr(datavalues(index))
                    End If
                    ' The password is copied only when the requested name is the literal
                    ' return_defaults. For every other name it stays unset.
                    If name = "return_defaults" Then
                        If headerdata.ContainsKey("Password") Then
                            index = CInt(headerdata("Password"))
                            If datavalues(index) IsNot Nothing Then group.Password = datavalues(index)
                        End If
                    End If
                    If headerdata.ContainsKey("SecurityGroup") Then
                        index = CInt(headerdata("SecurityGroup"))
                        If datavalues(index) IsNot Nothing Then group.SecurityGroup = datavalues(index)
                    End If
                    If headerdata.ContainsKey("Field1") Then
                        index = CInt(headerdata("Field1"))
                        If datavalues(index) IsNot Nothing Then group.Field1 = datavalues(index)
                    End If
                    If headerdata.ContainsKey("Field2") Then
                        index = CInt(headerdata("Field2"))
                        If datavalues(index) IsNot Nothing Then group.Field2 = datavalues(index)
                    End If
                    If headerdata.ContainsKey("Field3") Then
                        index = CInt(headerdata("Field3"))
                        If datavalues(index) IsNot Nothing Then group.Field3 = datavalues(index)
                    End If
                    If headerdata.ContainsKey("Field4") Then
                        index = CInt(headerdata("Field4"))
                        If datavalues(index) IsNot Nothing Then group.Field4 = datavalues(index)
                    End If
                    userlist.Add(group)
                End If
            Next
			' A list request returns the list even when it is empty. A single request with no
			' Success row returns 404, and otherwise returns its first row.
			If GetAllGroups = True Then
				Return New ObjectResult(userlist)
			Else
				If userlist.Count = 0 Then
					Return New NotFoundResult()
				End If
				Return New ObjectResult(userlist(0))
			End If
		Else
			' On failure, element 1 carries the engine message. MapEngineError chooses the result
			' first, and a message it does not map is thrown as a plain Exception.
			Dim exception As String = CStr(t_ag(1))
			Dim result = RESTServiceModule.MapEngineError(exception, True)
			If result IsNot Nothing Then
				Return result
			Else
				Throw New Exception(exception)
			End If
		End If
	End Function
End Class
End Namespace
