' Turns REST requests about alarm logging groups into calls on the alarm log engine, and turns the
' engine's replies into ASP.NET Core results. Every method picks its route the same way: when
' networknode and ldc are both blank it calls OASAlarmLog directly with the session's user name
' and encrypted password, and otherwise it sends the named operation and an argument array through
' GetLDCData. Most replies are arrays whose first element is "Success" or a failure marker and
' whose second element is the message, and a Nothing reply becomes a RESTNetworkException. Failure
' text containing "Invalid Security Access" becomes a 401, certain other phrases become a 404, and
' other failures return a Response with status "ERROR". Creating a group is a two-step sequence:
' add the group, then set its parameters.
Imports Microsoft.AspNetCore.Mvc
Imports NormeTra.UaClient
Imports ZalreZo.CalraRen.Messages
Imports OASCodeModule
Imports System.Security.Cryptography
Imports CIPLibrary
Imports System.Collections.Generic
Imports Newtonsoft.Json.Linq
Imports ZalreZo.CalraRen
Imports System.Text
Imports NormeTra.UaBase
Imports Newtonsoft.Json
Imports System.IO

Namespace CalraRen
''' <summary>
''' Holds only shared functions and no fields, so nothing is kept between calls; each request brings
''' its own session and routing values.
''' </summary>
Public Class AlarmLogControllerCore

    ''This is internal-only for making groups for import
    ''This should be OK maintaining a direct-DB connection as we're only performing a single transaction
    ''and we should be in a short form here
    Public Shared Function CreateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of AlarmLog),
                                        Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        ' Collects one failure line for each group that could not be created. If the list is still
        ' empty at the end, every group succeeded, so the list alone decides between the OK and
        ' ERROR response.
        Dim groupResults As New List(Of String)
        ' An empty batch gets an ERROR body instead of OK, so a caller can tell that nothing was
        ' attempted.
        If groups.Count < 1 Then
            Dim response As New Response
            response.status = "ERROR"
            response.messages = New List(Of String) From {"NO GROUPS DEFINED"}
            Return New ObjectResult(response)
        End If
        For Each grp In groups
            ' GetNamesAndValues is read before the name check. It must return parameter names at
            ' index 0 and matching values at index 1, because DirectCast throws if either element
            ' has another type.
            Dim namesandvalues = grp.GetNamesAndValues
            Dim result As String()
            Dim params = DirectCast(namesandvalues(0), String())
            Dim values = DirectCast(namesandvalues(1), Object())
            Dim group As String
            ' A group without a name is reported and skipped, and the loop moves on to the next
            ' group instead of failing the whole batch.
            If Not grp.Name Is Nothing Then
                group = grp.Name
            Else
                groupResults.Add("Create group failed, name was not specified.")
                Continue For
            End If

            ' The direct call needs both routing values to be blank; a value in either one sends
            ' the request through GetLDCData. That route receives an empty string where the user
            ' name would be, along with the encrypted password.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                result = OASAlarmLog.SecureAddAlarmDB(session.Username, session.CryptPassword, group, False, False)
            Else
                ' The routed reply is cast to String(), so a reply of any other array type throws
                ' InvalidCastException here.
                result = DirectCast(GetLDCData("SecureAddAlarmDB", {1, "", session.CryptPassword, group}, networknode, ldc), String())
            End If
            ' A Nothing reply aborts the whole batch with RESTNetworkException. Groups handled
            ' earlier in the loop have already been created and are not undone here.
            If result Is Nothing Then
                Throw New RESTNetworkException()
            ElseIf result(0) <> "Success" Then
                ' Each failure is recorded as the group name, a space and the engine's message.
                ' The parameter step is skipped because the group was not added.
                groupResults.Add(group & " " & result(1))
            Else
                'set the parameters
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    ' Parameters are written only after a successful add, so a group that fails at
                    ' the add step never receives values.
                    result = OASAlarmLog.SecureSetAlarmDB_Parameter_Values(session.Username, session.CryptPassword, params, values, group, 2, False, False)
                Else
                    result = DirectCast(GetLDCData("SecureSetAlarmDB_Parameter_Values", {1, "", session.CryptPassword, params, values, group}, networknode, ldc), String())
                End If
                If result Is Nothing Then
                    Throw New RESTNetworkException()
                ElseIf result(0) <> "Success" Then
                    ' A group that was added but whose parameters were rejected still exists; only
                    ' this message reports the partial result.
                    groupResults.Add(group & " " & result(1))
                End If
            End If
        Next

        Dim responseObj As New Response
        responseObj.status = "OK"
        responseObj.messages = New List(Of String) From {"CREATE COMPLETE"}

        Dim rslt As IActionResult

        ' One security failure turns the whole batch into a bare 401, even when other groups were
        ' created. For example, lines "A ... Invalid Security Access" and "B ..." yield
        ' Unauthorized, not an ERROR list.
        If groupResults.Count > 0 Then
            For Each i In groupResults
                If i.Contains("Invalid Security Access") Then
                    rslt = New UnauthorizedResult
                    Return rslt
                End If
            Next
            ' Without a security failure, the ERROR body replaces "CREATE COMPLETE" with every
            ' recorded failure line, in loop order.
            responseObj.status = "ERROR"
            responseObj.messages = groupResults
        End If

        ' Both the untouched OK body and the ERROR body go out through an ObjectResult with no
        ' status code, which ASP.NET Core sends as 200. Callers must therefore read the status
        ' field to detect an ERROR.
        rslt = New ObjectResult(responseObj)
        Return rslt
    End Function


    ''This is for CRUD
    Public Shared Function CreateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As AlarmLog,
                                       Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult

        ' A missing body gets an ERROR body rather than an HTTP error, the same way CreateGroups
        ' answers an empty batch.
        If group Is Nothing Then
            Dim response As New Response
            response.status = "ERROR"
            response.messages = New List(Of String) From {"GROUP NOT DEFINED"}
            Return New ObjectResult(response)
        Else
            Dim grpname As String
            ' A name passed separately wins over the one in the body. It is written back onto the
            ' group object before its values are read, so the add and set calls and the object
            ' itself all use one name.
            If name Is Nothing Then
                grpname = group.Name
            Else
                grpname = name
                group.Name = name
            End If

            Dim result As String()

            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' Same two-step sequence as CreateGroups: add the group, then set its parameters.
                result = OASAlarmLog.SecureAddAlarmDB(session.Username, session.CryptPassword, grpname, False, False)
            Else
                result = DirectCast(GetLDCData("SecureAddAlarmDB", {1, "", session.CryptPassword, grpname}, networknode, ldc), String())
            End If
            If result Is Nothing Then
                Throw New RESTNetworkException()
            End If
            ' If the add fails, the parameter step is skipped and result still holds the add
            ' reply, so the check below reports the add failure. If the add succeeds, result is
            ' replaced by the parameter reply.
            If result(0) = "Success" Then
                'set the parameters
                Dim namesandvalues = group.GetNamesAndValues()
                Dim params = DirectCast(namesandvalues(0), String())
                Dim values = DirectCast(namesandvalues(1), Object())
                If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                    result = OASAlarmLog.SecureSetAlarmDB_Parameter_Values(session.Username, session.CryptPassword, params, values, grpname, 2, False, False)
                Else
                    result = DirectCast(GetLDCData("SecureSetAlarmDB_Parameter_Values", {1, "", session.CryptPassword, params, values, grpname}, networknode, ldc), String())
                End If
            End If

            ' The OK body is built up front and is overwritten only when the last reply shows a
            ' failure.
            Dim responseObj As New Response
            responseObj.status = "OK"
            responseObj.messages = New List(Of String) From {"CREATE COMPLETE"}
            Dim rslt As IActionResult

            ' Only the last engine reply is examined. A 401 is returned when its message mentions
            ' invalid security access; otherwise that single message becomes the ERROR body.
            ' Unlike the update and delete paths, no 404 mapping is done here.
            If result Is Nothing Then
                Throw New RESTNetworkException()
            ElseIf result(0) <> "Success" Then
                Dim resp = result(1)
                If resp.Contains("Invalid Security Access") Then
                    rslt = New UnauthorizedResult
                    Return rslt
                End If
                responseObj.status = "ERROR"
                responseObj.messages = New List(Of String) From {resp}
            End If

            rslt = New ObjectResult(responseObj)
            Return rslt
        End If
    End Function

    Public Shared Function UpdateGroups(ByVal session As WebRESTSession, ByVal groups As List(Of AlarmLog),
                                        Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        ' Same batch shape as CreateGroups, but each group only has its parameters set. No add
        ' step runs, so each group must already exist.
        Dim groupResults As New List(Of String)
        If groups.Count < 1 Then
            Dim response As New Response
            response.status = "ERROR"
            response.messages = New List(Of String) From {"NO GROUPS DEFINED"}
            Return New ObjectResult(response)
        End If
        For Each grp In groups

            Dim result As String()
            Dim group As String
            If Not grp.Name Is Nothing Then
                group = grp.Name
            Else
                groupResults.Add("Update group failed, name was not specified.")
                Continue For
            End If

            ' Both branches read names and values the same way; they differ only in whether the
            ' engine is called directly or through GetLDCData.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                Dim namesandvalues = grp.GetNamesAndValues
                Dim params = DirectCast(namesandvalues(0), String())
                Dim values = DirectCast(namesandvalues(1), Object())
                result = OASAlarmLog.SecureSetAlarmDB_Parameter_Values(session.Username, session.CryptPassword, params, values, group, 2, False, False)
            Else
                Dim namesandvalues = grp.GetNamesAndValues
                Dim params = DirectCast(namesandvalues(0), String())
                Dim values = DirectCast(namesandvalues(1), Object())
                result = DirectCast(GetLDCData("SecureSetAlarmDB_Parameter_Values", {1, "", session.CryptPassword, params, values, group}, networknode, ldc), String())
            End If
            ' A Nothing reply aborts the remaining groups, and earlier groups keep the parameters
            ' already written.
            If result Is Nothing Then
                Throw New RESTNetworkException()
            ElseIf result(0) <> "Success" Then
                groupResults.Add(group & " " & result(1))
            End If
        Next

        Dim responseObj As New Response
        responseObj.status = "OK"
        responseObj.messages = New List(Of String) From {"UPDATE COMPLETE"}

        Dim rslt As IActionResult

        ' Messages are scanned in loop order, and the first one matching either phrase decides the
        ' result. With "A ... does not exist" before "B ... Invalid Security Access" the reply is
        ' 404; with the order reversed it is 401.
        If groupResults.Count > 0 Then
            For Each i In groupResults
                If i.Contains("Invalid Security Access") Then
                    rslt = New UnauthorizedResult
                    Return rslt
                ElseIf i.Contains("does not exist") Then
                    rslt = New NotFoundResult
                    Return rslt
                End If
            Next
            ' If no message matches either phrase, all failure lines are returned together under
            ' ERROR.
            responseObj.status = "ERROR"
            responseObj.messages = groupResults
        End If

        rslt = New ObjectResult(responseObj)
        Return rslt
    End Function

    ''This is for CRUD
    Public Shared Function UpdateGroup(ByVal session As WebRESTSession, ByVal name As String, ByVal group As AlarmLog,
                                       Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        If group Is Nothing Then
            Dim response As New Response
            response.status = "ERROR"
            response.messages = New List(Of String) From {"GROUP NOT DEFINED"}
            Return New ObjectResult(response)
        Else
            Dim grpname As String
            ' As in CreateGroup, a separately passed name overrides the body's name and is written
            ' onto it before GetNamesAndValues is called.
            If name Is Nothing Then
                grpname = group.Name
            Else
                grpname = name
                group.Name = name
            End If

            Dim result As String()
            Dim namesandvalues = group.GetNamesAndValues
            Dim params = DirectCast(namesandvalues(0), String())
            Dim values = DirectCast(namesandvalues(1), Object())
            ' Only the parameter-set call runs, so a group that does not exist yet is not created
            ' here.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                result = OASAlarmLog.SecureSetAlarmDB_Parameter_Values(session.Username, session.CryptPassword, params, values, grpname, 2, False, False)
            Else
                result = DirectCast(GetLDCData("SecureSetAlarmDB_Parameter_Values", {1, "", session.CryptPassword, params, values, grpname}, networknode, ldc), String())
            End If
            Dim responseObj As New Response
            responseObj.status = "OK"
            responseObj.messages = New List(Of String) From {"UPDATE COMPLETE"}
            Dim rslt As IActionResult

            ' Security failures map to 401 and "does not exist" maps to 404, checked in that
            ' order. Any other failure text is returned as the only ERROR message.
            If result Is Nothing Then
                Throw New RESTNetworkException()
            ElseIf result(0) <> "Success" Then
                Dim resp = result(1)
                If resp.Contains("Invalid Security Access") Then
                    rslt = New UnauthorizedResult
                    Return rslt
                ElseIf resp.Contains("does not exist") Then
                    rslt = New NotFoundResult
                    Return rslt
                End If
                responseObj.status = "ERROR"
                responseObj.messages = New List(Of String) From {resp}
            End If

            rslt = New ObjectResult(responseObj)
            Return rslt
        End If
    End Function

    ''This is for CRUD
    Public Shared Function DeleteGroup(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        ' alName and name hold the same value: the direct call uses one and the routed call uses
        ' the other.
        Dim alName As String = name
        Dim result As String()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            result = OASAlarmLog.SecureRemoveAlarmDB(session.Username, session.CryptPassword, alName, False)
        Else
            result = DirectCast(GetLDCData("SecureRemoveAlarmDB", {1, "", session.CryptPassword, name}, networknode, ldc), String())
        End If

        Dim responseObj As New Response
        responseObj.status = "OK"
        responseObj.messages = New List(Of String) From {"DELETE COMPLETE"}
        Dim rslt As IActionResult

        ' The engine's "Cannot Delete Alarm Logging Group" message is treated as a missing group
        ' and returned as 404. Other non-security failures come back as an ERROR body carrying
        ' that message.
        If result Is Nothing Then
            Throw New RESTNetworkException()
        ElseIf result(0) <> "Success" Then
            Dim resp = result(1)
            If resp.Contains("Invalid Security Access") Then
                rslt = New UnauthorizedResult
                Return rslt
            ElseIf resp.Contains("Cannot Delete Alarm Logging Group") Then
                rslt = New NotFoundResult
                Return rslt
            End If
            responseObj.status = "ERROR"
            responseObj.messages = New List(Of String) From {resp}
        End If

        rslt = New ObjectResult(responseObj)
        Return rslt
    End Function

    ''Test connection
    Public Shared Function TestConnection(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        ' Returns the engine's own status and message as a 200 body, so a failed connection test
        ' shows up in the status field rather than as an HTTP error.
        Dim rslts As String() = Nothing
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            rslts = OASAlarmLog.SecureTestDBConnection(session.Username, session.CryptPassword, name)
        Else
            rslts = DirectCast(GetLDCData("SecureTestDBConnection", {1, "", session.CryptPassword, name}, networknode, ldc), String())
        End If
        ' An empty reply is treated like no reply, because at least the status element is needed.
        If rslts Is Nothing OrElse rslts.Length = 0 Then
            Throw New RESTNetworkException()
        Else
            ' A Nothing status becomes an empty string and a one-element reply gets an empty
            ' message, so the Contains check always has a string. For example, {"Success"} yields
            ' status "Success" and message "".
            Dim status = If(rslts(0), "")
            Dim msg = If(rslts.Length > 1, rslts(1), "")
            If msg.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            Else
                ' An anonymous object is used, so this body has lower-case status and message
                ' fields instead of the Response type's messages list.
                Dim response = New With {.status = status, .message = msg}
                Return New OkObjectResult(response)
            End If
        End If
    End Function


    ''verify table
    Public Shared Function VerifyTable(ByVal session As WebRESTSession, ByVal name As String, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        ' rslts has no declared type and holds whatever the engine returns. It is passed through
        ' unchanged as the 200 body, with no check for a Success marker.
        Dim rslts
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            rslts = OASAlarmLog.SecureVerifyAlarmTable(session.Username, session.CryptPassword, name)
        Else
            ' Unlike most routed calls, this reply is not cast, so whatever type the routed call
            ' returns reaches the client.
            rslts = GetLDCData("SecureVerifyAlarmTable", {1, "", session.CryptPassword, name}, networknode, ldc)
        End If
        If rslts Is Nothing Then
            Throw New RESTNetworkException()
        Else
            Return New OkObjectResult(rslts)
        End If
    End Function


    ''Get Most Recent History
    Public Shared Function RecentRows(ByVal session As WebRESTSession, ByVal name As String, ByVal limit As Integer, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing) As IActionResult
        ' limit is forwarded unchanged on both routes. As in VerifyTable, any non-Nothing reply is
        ' returned as-is with status 200, failure replies included.
        Dim rslts
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            rslts = OASAlarmLog.SecureGetAlarmRecentRows(session.Username, session.CryptPassword, name, limit)
        Else
            rslts = GetLDCData("SecureGetAlarmRecentRows", {1, "", session.CryptPassword, name, limit}, networknode, ldc)
        End If
        If rslts Is Nothing Then
            Throw New RESTNetworkException()
        Else
            Return New OkObjectResult(rslts)
        End If
    End Function


    ''' <summary>
    ''' Takes the user name and encrypted password directly instead of a session. It builds AlarmLog
    ''' objects for one named group, or for every group when GetAllGroups is True.
    ''' </summary>
    Public Shared Function GetGroupProperties(ByVal un As String, ByVal cryptpassword As String, ByVal GetAllGroups As Boolean, ByVal name As String, ByVal networknode As String, ByVal ldc As String) As IActionResult
        Dim rsltlist = New List(Of AlarmLog)
        Dim rslt As IActionResult
        ' VB string comparison treats Nothing as equal to "", so a missing user name is rejected
        ' here just like an empty one.
        If un = "" Then
            rslt = New UnauthorizedResult()
            Return rslt
        End If

        Dim rslts As Object()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            rslts = OASAlarmLog.SecureGetAlarmLogProperties(un, cryptpassword, name, 1, False, 1, GetAllGroups)
        Else
            rslts = GetLDCData("SecureGetAlarmLogProperties", {1, "", cryptpassword, name, 1, GetAllGroups}, networknode, ldc)
        End If

        ' The reply needs a status and a payload. On success the code also reads element 2, so a
        ' successful reply is expected to carry a third element with the group data.
        If rslts Is Nothing OrElse rslts.Length < 2 Then
            Throw New RESTNetworkException()
        ElseIf CStr(rslts(0)) = "Success" Then

            Dim properties As String() = DirectCast(rslts(1), String())
            ' In all-groups mode element 2 is already an array of entries. In single mode it is
            ' one entry, wrapped in a one-item array so the same loop serves both cases.
            Dim groupEntries As Object() = If(GetAllGroups, DirectCast(rslts(2), Object()), {rslts(2)})
            Dim entry As Object()
            Dim res As Dictionary(Of String, Object) = New Dictionary(Of String, Object)


            ' Builds a lookup from property name to its column index in each entry's field array.
            ' Blank names are skipped and a repeated name keeps its first index, so {"Name", "",
            ' "TableName", "Name"} gives Name → 0 and TableName → 2.
            For j = 0 To properties.GetLength(0) - 1 Step 1
                If properties(j) <> "" AndAlso Not (res.ContainsKey(properties(j))) Then
                    res.Add(properties(j), j)
                End If
            Next

            ' Each entry is itself an array, and i is reassigned before every field read within an
            ' entry.
            For Each entry In groupEntries
                Dim i As Integer
                ' Each entry carries its own status at index 0 and its field values at index 1.
                ' Entries that are not "Success" produce no AlarmLog, so in all-groups mode they
                ' drop out of the list without any message.
                If CStr(entry(0)) = "Success" Then
                    Dim fields As Object() = DirectCast(entry(1), Object())

                    Dim aLog As New AlarmLog

                    ' Every block below follows one pattern: a property is copied only when the
                    ' engine listed its name and the field value is not Nothing, so absent or null
                    ' properties keep the AlarmLog defaults. Each assignment relies on late-bound
                    ' conversion from Object to the property's type.
                    If (res.ContainsKey("Name")) Then
                        i = res("Name")
                        If fields(i) IsNot Nothing Then
                            aLog.Name = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("NetworkNodes")) Then
                        i = res("NetworkNodes")
                        If fields(i) IsNot Nothing Then
                            aLog.NetworkNodes = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeActiveAlarm")) Then
                        i = res("IncludeActiveAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeActiveAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeNotActiveAlarm")) Then
                        i = res("IncludeNotActiveAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeNotActiveAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeActiveAckedAlarm")) Then
                        i = res("IncludeActiveAckedAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeActiveAckedAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeNotActiveAckedAlarm")) Then
                        i = res("IncludeNotActiveAckedAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeNotActiveAckedAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeSystemAlarm")) Then
                        i = res("IncludeSystemAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeSystemAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeOPCAlarm")) Then
                        i = res("IncludeOPCAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeOPCAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeTagClientAlarm")) Then
                        i = res("IncludeTagClientAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeTagClientAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeHighHighAlarm")) Then
                        i = res("IncludeHighHighAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeHighHighAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeHighAlarm")) Then
                        i = res("IncludeHighAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeHighAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeLowAlarm")) Then
                        i = res("IncludeLowAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeLowAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeLowLowAlarm")) Then
                        i = res("IncludeLowLowAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeLowLowAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeDigitalAlarm")) Then
                        i = res("IncludeDigitalAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeDigitalAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeROCAlarm")) Then
                        i = res("IncludeROCAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeROCAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("MinPriority")) Then
                        i = res("MinPriority")
                        If fields(i) IsNot Nothing Then
                            aLog.MinPriority = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("MaxPriority")) Then
                        i = res("MaxPriority")
                        If fields(i) IsNot Nothing Then
                            aLog.MaxPriority = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("AlarmGroups")) Then
                        i = res("AlarmGroups")
                        If fields(i) IsNot Nothing Then
                            aLog.AlarmGroups = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("LoggingActive")) Then
                        i = res("LoggingActive")
                        If fields(i) IsNot Nothing Then
                            aLog.LoggingActive = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("UseTagValueToActivateLogging")) Then
                        i = res("UseTagValueToActivateLogging")
                        If fields(i) IsNot Nothing Then
                            aLog.UseTagValueToActivateLogging = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("TagForActivateLogging")) Then
                        i = res("TagForActivateLogging")
                        If fields(i) IsNot Nothing Then
                            aLog.TagForActivateLogging = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("RemoveOldData")) Then
                        i = res("RemoveOldData")
                        If fields(i) IsNot Nothing Then
                            aLog.RemoveOldData = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("RemoveOldDataDays")) Then
                        i = res("RemoveOldDataDays")
                        If fields(i) IsNot Nothing Then
                            aLog.RemoveOldDataDays = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("LogToCSV")) Then
                        i = res("LogToCSV")
                        If fields(i) IsNot Nothing Then
                            aLog.LogToCSV = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("AppendDateToCSVFileName")) Then
                        i = res("AppendDateToCSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.AppendDateToCSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("AppendHourToCSVFileName")) Then
                        i = res("AppendHourToCSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.AppendHourToCSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("AppendMinuteToCSVFileName")) Then
                        i = res("AppendMinuteToCSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.AppendMinuteToCSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("PathForCSVFileName")) Then
                        i = res("PathForCSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.PathForCSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("UseTagValueToChangePathForCSVFileName")) Then
                        i = res("UseTagValueToChangePathForCSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.UseTagValueToChangePathForCSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("TagForPathForCSVFileName")) Then
                        i = res("TagForPathForCSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.TagForPathForCSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("CSVFileName")) Then
                        i = res("CSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.CSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("UseTagValueToChangeCSVFileName")) Then
                        i = res("UseTagValueToChangeCSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.UseTagValueToChangeCSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("TagForCSVFileName")) Then
                        i = res("TagForCSVFileName")
                        If fields(i) IsNot Nothing Then
                            aLog.TagForCSVFileName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("LogToDB")) Then
                        i = res("LogToDB")
                        If fields(i) IsNot Nothing Then
                            aLog.LogToDB = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("DBProvider")) Then
                        i = res("DBProvider")
                        If fields(i) IsNot Nothing Then
                            aLog.DBProvider = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("DBServerName")) Then
                        i = res("DBServerName")
                        If fields(i) IsNot Nothing Then
                            aLog.DBServerName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("DatabaseName")) Then
                        i = res("DatabaseName")
                        If fields(i) IsNot Nothing Then
                            aLog.DatabaseName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("TableName")) Then
                        i = res("TableName")
                        If fields(i) IsNot Nothing Then
                            aLog.TableName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("UseWinNTAuthentication")) Then
                        i = res("UseWinNTAuthentication")
                        If fields(i) IsNot Nothing Then
                            aLog.UseWinNTAuthentication = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("DBUserName")) Then
                        i = res("DBUserName")
                        If fields(i) IsNot Nothing Then
                            aLog.DBUserName = fields(i)
                        End If
                    End If

                    ' Unlike every other property, DBPassword is copied only when the requested
                    ' name is exactly "return_defaults". For any other name the returned AlarmLog
                    ' keeps its default here, even if the engine supplied a value.
                    If name = "return_defaults" AndAlso (res.ContainsKey("DBPassword")) Then
                        i = res("DBPassword")
                        If fields(i) IsNot Nothing Then
                            aLog.DBPassword = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("TrustServerCertificate")) Then
                        i = res("TrustServerCertificate")
                        If fields(i) IsNot Nothing Then
                            aLog.TrustServerCertificate = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("UseTagValueForDBServerName")) Then
                        i = res("UseTagValueForDBServerName")
                        If fields(i) IsNot Nothing Then
                            aLog.UseTagValueForDBServerName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("TagForDBServerName")) Then
                        i = res("TagForDBServerName")
                        If fields(i) IsNot Nothing Then
                            aLog.TagForDBServerName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("UseTagValueForDatabaseName")) Then
                        i = res("UseTagValueForDatabaseName")
                        If fields(i) IsNot Nothing Then
                            aLog.UseTagValueForDatabaseName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("TagForDatabaseName")) Then
                        i = res("TagForDatabaseName")
                        If fields(i) IsNot Nothing Then
                            aLog.TagForDatabaseName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("UseTagValueForTableName")) Then
                        i = res("UseTagValueForTableName")
                        If fields(i) IsNot Nothing Then
                            aLog.UseTagValueForTableName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("TagForTableName")) Then
                        i = res("TagForTableName")
                        If fields(i) IsNot Nothing Then
                            aLog.TagForTableName = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeTagEvents")) Then
                        i = res("IncludeTagEvents")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeTagEvents = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("IncludeOperatorEvents")) Then
                        i = res("IncludeOperatorEvents")
                        If fields(i) IsNot Nothing Then
                            aLog.IncludeOperatorEvents = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("LogOneRecordPerAlarm")) Then
                        i = res("LogOneRecordPerAlarm")
                        If fields(i) IsNot Nothing Then
                            aLog.LogOneRecordPerAlarm = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("MongoDBSrv")) Then
                        i = res("MongoDBSrv")
                        If fields(i) IsNot Nothing Then
                            aLog.MongoDBSrv = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("EnableSSL")) Then
                        i = res("EnableSSL")
                        If fields(i) IsNot Nothing Then
                            aLog.EnableSSL = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("SSLCertificate")) Then
                        i = res("SSLCertificate")
                        If fields(i) IsNot Nothing Then
                            aLog.SSLCertificate = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("SSLKey")) Then
                        i = res("SSLKey")
                        If fields(i) IsNot Nothing Then
                            aLog.SSLKey = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("MySQLSSLMode")) Then
                        i = res("MySQLSSLMode")
                        If fields(i) IsNot Nothing Then
                            aLog.MySQLSSLMode = fields(i)
                        End If
                    End If

                    ' All provider port fields are copied whenever present, regardless of the
                    ' DBProvider value read earlier.
                    If (res.ContainsKey("MongoDBPort")) Then
                        i = res("MongoDBPort")
                        If fields(i) IsNot Nothing Then
                            aLog.MongoDBPort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("CassandraPort")) Then
                        i = res("CassandraPort")
                        If fields(i) IsNot Nothing Then
                            aLog.CassandraPort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("PostgreSQLPort")) Then
                        i = res("PostgreSQLPort")
                        If fields(i) IsNot Nothing Then
                            aLog.PostgreSQLPort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("SQLServerPort")) Then
                        i = res("SQLServerPort")
                        If fields(i) IsNot Nothing Then
                            aLog.SQLServerPort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("OraclePort")) Then
                        i = res("OraclePort")
                        If fields(i) IsNot Nothing Then
                            aLog.OraclePort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("mySQLPort")) Then
                        i = res("mySQLPort")
                        If fields(i) IsNot Nothing Then
                            aLog.mySQLPort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("MariaDBPort")) Then
                        i = res("MariaDBPort")
                        If fields(i) IsNot Nothing Then
                            aLog.MariaDBPort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("InfluxDBPort")) Then
                        i = res("InfluxDBPort")
                        If fields(i) IsNot Nothing Then
                            aLog.InfluxDBPort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("InfluxDBVersion")) Then
                        i = res("InfluxDBVersion")
                        If fields(i) IsNot Nothing Then
                            aLog.InfluxDBVersion = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("InfluxDBBucket")) Then
                        i = res("InfluxDBBucket")
                        If fields(i) IsNot Nothing Then
                            aLog.InfluxDBBucket = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("InfluxDBOrg")) Then
                        i = res("InfluxDBOrg")
                        If fields(i) IsNot Nothing Then
                            aLog.InfluxDBOrg = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("InfluxDBUrl")) Then
                        i = res("InfluxDBUrl")
                        If fields(i) IsNot Nothing Then
                            aLog.InfluxDBUrl = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("Url")) Then
                        i = res("Url")
                        If fields(i) IsNot Nothing Then
                            aLog.Url = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("InfluxDBToken")) Then
                        i = res("InfluxDBToken")
                        If fields(i) IsNot Nothing Then
                            aLog.InfluxDBToken = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("SecretKey")) Then
                        i = res("SecretKey")
                        If fields(i) IsNot Nothing Then
                            aLog.SecretKey = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("Cluster")) Then
                        i = res("Cluster")
                        If fields(i) IsNot Nothing Then
                            aLog.Cluster = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("AccessKey")) Then
                        i = res("AccessKey")
                        If fields(i) IsNot Nothing Then
                            aLog.AccessKey = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("AmazonRegion")) Then
                        i = res("AmazonRegion")
                        If fields(i) IsNot Nothing Then
                            aLog.AmazonRegion = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("RedshiftPort")) Then
                        i = res("RedshiftPort")
                        If fields(i) IsNot Nothing Then
                            aLog.RedshiftPort = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("ConnectTimeout")) Then
                        i = res("ConnectTimeout")
                        If fields(i) IsNot Nothing Then
                            aLog.ConnectTimeout = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("WebHistoryTimeOffset")) Then
                        i = res("WebHistoryTimeOffset")
                        If fields(i) IsNot Nothing Then
                            aLog.WebHistoryTimeOffset = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("DateTimeFieldHighRes")) Then
                        i = res("DateTimeFieldHighRes")
                        If fields(i) IsNot Nothing Then
                            aLog.DateTimeFieldHighRes = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("OracleUseTNSNamesFile")) Then
                        i = res("OracleUseTNSNamesFile")
                        If fields(i) IsNot Nothing Then
                            aLog.OracleUseTNSNamesFile = fields(i)
                        End If
                    End If

                    If (res.ContainsKey("OracleTNSNamesFolder")) Then
                        i = res("OracleTNSNamesFolder")
                        If fields(i) IsNot Nothing Then
                            aLog.OracleTNSNamesFolder = fields(i)
                        End If
                    End If

                    ' The AlarmLog is added only after every listed property has been applied, and
                    ' only for entries whose status was Success.
                    rsltlist.Add(aLog)
                End If
            Next
            ' All-groups mode returns the list. Single-group mode returns its first item, or an
            ' ERROR body carrying the entry status when the single entry was not "Success".
            If GetAllGroups Then
                rslt = New ObjectResult(rsltlist)
            ElseIf rsltlist.Count > 0 Then
                rslt = New ObjectResult(rsltlist(0))
            Else
                Dim response As New Response
                response.status = "ERROR"
                ' entry still refers to the last entry from the loop. In single-group mode that is
                ' the only entry, so its status text becomes the ERROR message.
                response.messages = New List(Of String) From {CStr(entry(0))}
                rslt = New ObjectResult(response)
            End If
        Else
            ' On an engine-level failure, element 1 is the error text and is passed to
            ' MapEngineError. If MapEngineError returns a result it is used as-is; if it returns
            ' Nothing, the text is raised as a plain Exception for the caller to handle.
            Dim rslterror As String = rslts(1)
            Dim errorresult = MapEngineError(rslterror, True)
            If errorresult IsNot Nothing Then
                rslt = errorresult
                Return rslt
            Else
                Throw New Exception(rslterror)
            End If
        End If

        Return rslt
    End Function



    ''' <summary>
    ''' Returns the export as CSV text rather than an IActionResult, so failures are raised as
    ''' exceptions for the caller to translate.
    ''' </summary>
    Public Shared Function ExportCSVAlarmLog(ByVal session As WebRESTSession, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing, Optional ByVal remoteCred As String = Nothing) As String
        Dim rslts As String
        Dim header As String
        Dim result As String()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' The header comes from a separate call from the rows, so it is obtained even when the
            ' row call later fails.
            header = OASAlarmLog.CSVAlarmDBHeaderString()
            result = OASAlarmLog.SecureGetCSVAlarmDBStrings(session.Username, session.CryptPassword, True)
        Else
            ' In routed mode the header is also fetched through GetLDCData, and a missing header
            ' reply aborts before the rows are requested.
            Dim hdr() As Object = GetLDCData("CSVAlarmDBHeaderString", {1}, networknode, ldc)
            If hdr Is Nothing Then Throw New RESTNetworkException()
            header = CStr(hdr(0))
            ' remoteCred, when not Nothing, replaces the session's encrypted password on the
            ' routed call only; the direct call always uses the session.
            result = DirectCast(GetLDCData("SecureGetCSVAlarmDBStrings", {1, "", If(remoteCred, session.CryptPassword)}, networknode, ldc), String())
        End If
        ' A Nothing or empty reply has no readable status and is treated as a network failure.
        If result Is Nothing OrElse result.Length < 1 Then
            Throw New RESTNetworkException()
        ElseIf result(0) = "Success" Then
            Dim sb As New StringBuilder
            sb.AppendLine(header)
            ' Every element equal to "Success" is skipped, not only the first, and each remaining
            ' row goes on its own line after the header. For example, {"Success", "r1", "r2"}
            ' gives header, r1 and r2, each ending with a line break.
            For Each item In result
                If item <> "Success" Then
                    sb.AppendLine(item)
                End If
            Next
            rslts = sb.ToString
        Else
            ' A failure whose message mentions "to Export" is treated as an empty export and
            ' yields only the header followed by CR LF. Security failures and any other message
            ' raise exceptions instead.
            If result(1).Contains("Invalid Security Access") Then
                Throw New UnauthorizedAccessException()
            ElseIf result(1).Contains("to Export") Then
                rslts = header & vbCrLf
            Else
                Throw New ApplicationException(result(1))
            End If
        End If
        Return rslts
    End Function


    Public Shared Function ImportCSVAlarmLog(ByVal session As WebRESTSession, ByVal alarms As System.IO.Stream, Optional ByVal networknode As String = Nothing, Optional ByVal ldc As String = Nothing, Optional ByVal remoteCred As String = Nothing) As IActionResult
        ' The whole upload is read into memory at once, and closing the reader also closes the
        ' incoming stream.
        Dim reader As New StreamReader(alarms)
        Dim commandstring = reader.ReadToEnd()
        reader.Close()

        ' Splitting on both CR and LF with empty entries removed makes CRLF, LF and CR endings
        ' equivalent and drops blank lines. For example, "a\r\nb\r\n\r\nc" becomes {"a", "b",
        ' "c"}.
        Dim cmds As String() = commandstring.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Dim result As String()

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            result = OASAlarmLog.SecureCSVImportAlarmDBs(session.Username, session.CryptPassword, cmds, True)
        Else
            ' As in the export, remoteCred overrides the session password only on the routed path.
            result = DirectCast(GetLDCData("SecureCSVImportAlarmDBs", {1, "", If(remoteCred, session.CryptPassword), cmds}, networknode, ldc), String())
        End If
        ' A status and at least one message are both required, so a reply of only {"Success"} is
        ' treated like a network failure.
        If result Is Nothing OrElse result.Length < 2 Then
            Throw New RESTNetworkException()
        End If

        Dim messagesList = New List(Of String)
        ' The message list is attached before it is filled, so entries added below appear in the
        ' response without reassigning it.
        Dim responseObj As New Response With {.status = If(result(0) = "Success", "OK", "ERROR"), .messages = messagesList}
        Dim rslt As IActionResult

        If result(0) = "Success" Then
            ' On success, every element after the status is returned as a message, in the order
            ' the engine gave them.
            For i = 1 To result.Length - 1 Step 1
                messagesList.Add(result(i))
            Next

        Else
            ' On failure only element 1 is kept, and any later elements are dropped.
            Dim resp = result(1)
            If resp.Contains("Invalid Security Access") Then
                rslt = New UnauthorizedResult
                Return rslt
            End If
            responseObj.status = "ERROR"
            responseObj.messages = New List(Of String) From {resp}
        End If

        ' As in the other methods, both OK and ERROR bodies go out through an ObjectResult; only a
        ' security failure changes the HTTP result type.
        rslt = New ObjectResult(responseObj)
        Return rslt
    End Function
End Class
End Namespace
