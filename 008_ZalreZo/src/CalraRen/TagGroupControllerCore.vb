' Exposes tag group operations (listing, reading, creating, renaming or updating, deleting, and
' ISA-95 level queries) as ASP.NET Core action results built from engine replies. Each public
' method picks its backend from `networknode` and `ldc`: when both are blank it calls
' `OASTagGroups` on the local engine, otherwise it calls `GetLDCData` with the method name and an
' argument array. Name-based calls reply with a string array whose first entry is "Success" or, on
' failure, is followed by a message that is checked for security and "does not exist" text. ISA-95
' extended properties are only written or read on the local engine. The shared parse and convert
' helpers map those properties between the text form used in the REST body and the numeric form
' used by `GroupInfo`.
Imports Microsoft.AspNetCore.Mvc
Imports BrilaRel
Imports ZalreZo.CalraRen.Messages

Namespace CalraRen
Public Class TagGroupControllerCore

    ''' <summary>
    ''' Turns the REST text for a level into the enum, falling back to `Unassigned` for blank or
    ''' unparseable input. The match ignores case, and `Enum.TryParse` also accepts numeric text
    ''' such as "3", even if no member has that value.
    ''' </summary>
    Private Shared Function ParseIsa95Level(ByVal levelString As String) As Isa95Level
        If String.IsNullOrWhiteSpace(levelString) Then Return Isa95Level.Unassigned
        Dim parsed As Isa95Level
        If [Enum].TryParse(Of Isa95Level)(levelString, True, parsed) Then Return parsed
        Return Isa95Level.Unassigned
    End Function

    ''' <summary>
    ''' Returns the enum value as an Integer, with -1 marking no type. Blank or unknown text gives
    ''' -1, which the read-back code treats as unset because it only converts values that are 0 or
    ''' higher.
    ''' </summary>
    Private Shared Function ParseIsa95WorkCenterType(ByVal typeString As String) As Integer
        If String.IsNullOrWhiteSpace(typeString) Then Return -1
        Dim parsed As Isa95WorkCenterType
        If [Enum].TryParse(Of Isa95WorkCenterType)(typeString, True, parsed) Then Return CInt(parsed)
        Return -1
    End Function

    ''' <summary>
    ''' Works the same way as the work-center parser: a case-insensitive parse, with -1 when the
    ''' text is blank or does not parse.
    ''' </summary>
    Private Shared Function ParseIsa95WorkUnitType(ByVal typeString As String) As Integer
        If String.IsNullOrWhiteSpace(typeString) Then Return -1
        Dim parsed As Isa95WorkUnitType
        If [Enum].TryParse(Of Isa95WorkUnitType)(typeString, True, parsed) Then Return CInt(parsed)
        Return -1
    End Function

    ''' <summary>
    ''' Builds the engine's `GroupInfo` from a REST body, parsing the three ISA-95 fields and
    ''' copying the identifier strings unchanged. An unparseable field is sent as `Unassigned` or -1
    ''' rather than rejected, so bad input clears that property instead of failing the request.
    ''' </summary>
    Private Shared Function ConvertToGroupInfo(ByVal taggroup As TagGroup) As GroupInfo
        Return New GroupInfo() With {
            .Name = taggroup.name,
            .Isa95Level = CInt(ParseIsa95Level(taggroup.isa95Level)),
            .Isa95WorkCenterType = ParseIsa95WorkCenterType(taggroup.isa95WorkCenterType),
            .Isa95WorkUnitType = ParseIsa95WorkUnitType(taggroup.isa95WorkUnitType),
            .ExportNameOverride = taggroup.exportNameOverride,
            .SiteId = taggroup.siteId,
            .WorkUnitId = taggroup.workUnitId,
            .EquipmentModuleId = taggroup.equipmentModuleId,
            .ControlModuleId = taggroup.controlModuleId
        }
    End Function

    ''' <summary>
    ''' True when any of the eight extended fields is non-blank. Create and update use this to
    ''' decide whether to call `SecureUpdateGroupProperties`; `name` and `ref` are not counted.
    ''' </summary>
    Private Shared Function HasExtendedProperties(ByVal taggroup As TagGroup) As Boolean
        Return Not String.IsNullOrWhiteSpace(taggroup.isa95Level) OrElse
               Not String.IsNullOrWhiteSpace(taggroup.isa95WorkCenterType) OrElse
               Not String.IsNullOrWhiteSpace(taggroup.isa95WorkUnitType) OrElse
               Not String.IsNullOrWhiteSpace(taggroup.exportNameOverride) OrElse
               Not String.IsNullOrWhiteSpace(taggroup.siteId) OrElse
               Not String.IsNullOrWhiteSpace(taggroup.workUnitId) OrElse
               Not String.IsNullOrWhiteSpace(taggroup.equipmentModuleId) OrElse
               Not String.IsNullOrWhiteSpace(taggroup.controlModuleId)
    End Function

    Public Shared Function GetValidIsa95Levels(
            ByVal session As WebRESTSession,
            ByVal path As String,
            ByVal isNew As Boolean,
            Optional networknode As String = Nothing,
            Optional ldc As String = Nothing) As IActionResult

        ' Only the local engine answers ISA-95 level queries. For a remote
        ' network node or LDC the levels are reported as unsupported.
        If Not String.IsNullOrWhiteSpace(networknode) OrElse
           Not String.IsNullOrWhiteSpace(ldc) Then
            ' Remote targets get a 200 body with `supported` false rather than an error, so
            ' clients can hide level choices.
            Return New ObjectResult(New With {.supported = False})
        End If

        ' A `path` of Nothing is sent as an empty string.
        Dim result As Valid_Isa95_Levels_Result = OASTagGroups.SecureGetValidIsa95Levels(
            session.Username,
            session.CryptPassword,
            If(path, ""),
            isNew,
            False)

        ' Nothing is returned only when the engine connection failed.
        If result Is Nothing Then
            Throw New RESTNetworkException()
        End If

        If Not result.Success Then
            ' This compares the whole error string exactly, unlike the other methods, which look
            ' for the same text with `Contains`.
            If String.Equals(result.ErrorString, "Invalid Security Access", StringComparison.Ordinal) Then
                Return New UnauthorizedResult()
            End If
            Dim errResp As New Messages.Response
            errResp.status = "ERROR"
            errResp.messages = New List(Of String) From {If(result.ErrorString, "Error getting valid ISA-95 levels")}
            Return New ObjectResult(errResp)
        End If

        ' Convert numeric Isa95Level values to their names.
        Dim names As New List(Of String)
        ' A null `ValidLevels` yields an empty array. Converting an integer that no enum member
        ' has produces its digits as the name.
        If result.ValidLevels IsNot Nothing Then
            For Each lvl In result.ValidLevels
                names.Add(CType(lvl, Isa95Level).ToString())
            Next
        End If

        ' The three single-level fields use `Isa95LevelName`, so a 0 or negative level comes back
        ' as null instead of a name.
        Return New ObjectResult(New With {
            .supported = True,
            .validLevels = names.ToArray(),
            .parentLevel = Isa95LevelName(result.ParentLevel),
            .minLevelFromChildren = Isa95LevelName(result.MinLevelFromChildren),
            .currentLevel = Isa95LevelName(result.CurrentLevel)
        })
    End Function

    ''' <summary>
    ''' Values of 0 or below mean no level and give Nothing. For example, a parent level of 0
    ''' serialises as null, while a parent level of 2 gives the name of enum value 2.
    ''' </summary>
    Private Shared Function Isa95LevelName(ByVal lvl As Integer) As String
        If lvl <= 0 Then Return Nothing
        Return CType(lvl, Isa95Level).ToString()
    End Function

    Public Shared Function CreateTagGroup(
            ByVal session As WebRESTSession,
            ByVal taggroup As TagGroup,
            Optional networknode As String = Nothing,
            Optional ldc As String = Nothing) As IActionResult

        Dim stringReply() As String

        ' `And` evaluates both checks. Together they mean the local engine only when neither
        ' target is given, which is the same rule used in every method here.
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            stringReply = OASTagGroups.SecureAddGroup(
                session.Username,
                session.CryptPassword,
                taggroup.name,
                taggroup.ref,
                False,
                False)
        Else
            ' The remote reply comes back as an Object and is cast to `String()`. It can then go
            ' through the same checks as the local reply, including the Nothing check that
            ' follows.
            stringReply = CType(GetLDCData(
                "SecureAddGroup",
                New Object() {1, "", session.CryptPassword, taggroup.name, taggroup.ref},
                networknode,
                ldc), String())
        End If

        If stringReply Is Nothing Then Throw New RESTNetworkException()

        ' A reply whose first entry is not "Success" is an error. The message is the second entry
        ' when one exists, otherwise a fixed fallback text.
        If stringReply.Length > 0 AndAlso stringReply(0) <> "Success" Then
            Dim message As String = If(stringReply.Length > 1, stringReply(1), "Error adding Group")
            If message.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            Else
                Dim errorResponse As New Response()
                errorResponse.status = "ERROR"
                errorResponse.messages = New List(Of String) From {message}
                Return New ObjectResult(errorResponse)
            End If
        Else
            ' Audit: notify configserver that the change succeeded.
            Try
                ' The audit call sits in an empty Catch, so any failure in it is swallowed and
                ' never changes the response to a group that was already created. Null-conditional
                ' access passes empty strings if the session or the body is missing.
                OASConfig.EmitGroupAdd(If(session?.Username, ""), If(taggroup?.name, ""))
            Catch
            End Try
        End If

        ' Set extended properties if any were provided
        If HasExtendedProperties(taggroup) AndAlso
           String.IsNullOrWhiteSpace(networknode) AndAlso String.IsNullOrWhiteSpace(ldc) Then

            ' Extended properties are addressed by full dotted path. For example, ref "Plant" with
            ' name "Line1" gives "Plant.Line1", while a blank ref gives just "Line1".
            Dim groupPath As String = If(String.IsNullOrWhiteSpace(taggroup.ref), taggroup.name, taggroup.ref & "." & taggroup.name)
            Dim groupInfo As GroupInfo = ConvertToGroupInfo(taggroup)

            ' This runs only after the group exists, so the add step and the property step are
            ' separate engine calls. A failure here leaves the group in place.
            Dim propResult As Get_GroupsResult = OASTagGroups.SecureUpdateGroupProperties(
                session.Username,
                session.CryptPassword,
                groupPath,
                groupInfo,
                False)

            ' The message says the group was created, so the client knows a retry of the create is
            ' not needed.
            If Not propResult.Success Then
                Dim errorResponse As New Response()
                errorResponse.status = "ERROR"
                errorResponse.messages = New List(Of String) From {"Group created but failed to set extended properties: " & If(propResult.ErrorString, "Unknown error")}
                Return New ObjectResult(errorResponse)
            End If

            ' Return the full group with properties
            Dim groupResult As New TagGroup()
            groupResult.name = taggroup.name
            If propResult.Groups IsNot Nothing AndAlso propResult.Groups.Length > 0 Then
                Dim g As GroupInfo = propResult.Groups(0)
                ' A level of 0 or below and type values below 0 are the unset markers from
                ' `ConvertToGroupInfo`, so those fields stay null in the response.
                If g.Isa95Level > 0 Then groupResult.isa95Level = CType(g.Isa95Level, Isa95Level).ToString()
                If g.Isa95WorkCenterType >= 0 Then groupResult.isa95WorkCenterType = CType(g.Isa95WorkCenterType, Isa95WorkCenterType).ToString()
                If g.Isa95WorkUnitType >= 0 Then groupResult.isa95WorkUnitType = CType(g.Isa95WorkUnitType, Isa95WorkUnitType).ToString()
                groupResult.exportNameOverride = g.ExportNameOverride
                groupResult.siteId = g.SiteId
                groupResult.workUnitId = g.WorkUnitId
                groupResult.equipmentModuleId = g.EquipmentModuleId
                groupResult.controlModuleId = g.ControlModuleId
            End If

            Dim fullResponse As New Response()
            fullResponse.status = "OK"
            fullResponse.data = groupResult
            fullResponse.messages = New List(Of String) From {"CREATE COMPLETE"}
            Return New ObjectResult(fullResponse)
        End If

        ' Reached for remote targets and for bodies with no extended fields. Only the name is
        ' echoed, and any extended fields sent to a remote target are ignored.
        Dim minimalResponse As New Response()
        minimalResponse.status = "OK"
        minimalResponse.data = New TagGroup() With {.name = taggroup.name}
        minimalResponse.messages = New List(Of String) From {"CREATE COMPLETE"}
        Return New ObjectResult(minimalResponse)
    End Function

    ''' <summary>
    ''' `trend` selects trend-point group names. `ext` asks for full `GroupInfo` details, but only
    ''' on the local engine and only without `trend`; every other combination returns a plain array
    ''' of names.
    ''' </summary>
    Public Shared Function GetTagGroups(
            ByVal session As WebRESTSession,
            ByVal ref As String,
            Optional networknode As String = Nothing,
            Optional ldc As String = Nothing,
            Optional trend As Boolean = False,
            Optional ext As Boolean = False) As IActionResult

        Dim stringReply() As String
        Dim nameList As List(Of String)

        ' The checks are ordered so that `trend` wins: a request with both `ext` and `trend` takes
        ' the trend name path below.
        If ext AndAlso Not trend AndAlso
           (String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc)) Then

            Dim nativeResult As Get_GroupsResult = OASTagGroups.SecureGetGroups(
                session.Username,
                session.CryptPassword,
                ref,
                False)

            If Not nativeResult.Success Then
                ' Unlike `GetValidIsa95Levels`, this matches the security text anywhere inside the
                ' error string.
                If nativeResult.ErrorString IsNot Nothing AndAlso nativeResult.ErrorString.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                End If
                Dim errResp As New Response()
                errResp.status = "ERROR"
                errResp.messages = New List(Of String) From {If(nativeResult.ErrorString, "Error Obtaining Groups")}
                Return New ObjectResult(errResp)
            End If

            Dim extList As New List(Of TagGroup)
            If nativeResult.Groups IsNot Nothing Then
                For Each g As GroupInfo In nativeResult.Groups
                    Dim tg As New TagGroup()
                    tg.name = g.Name
                    ' Every returned group gets the requested `ref` as its parent, since
                    ' `SecureGetGroups` is queried for that one level.
                    tg.ref = ref
                    ' The same sentinel rules as in create: only a level above 0 or a type of 0 or
                    ' higher is turned into a name.
                    If g.Isa95Level > 0 Then tg.isa95Level = CType(g.Isa95Level, Isa95Level).ToString()
                    If g.Isa95WorkCenterType >= 0 Then tg.isa95WorkCenterType = CType(g.Isa95WorkCenterType, Isa95WorkCenterType).ToString()
                    If g.Isa95WorkUnitType >= 0 Then tg.isa95WorkUnitType = CType(g.Isa95WorkUnitType, Isa95WorkUnitType).ToString()
                    tg.exportNameOverride = g.ExportNameOverride
                    tg.siteId = g.SiteId
                    tg.workUnitId = g.WorkUnitId
                    tg.equipmentModuleId = g.EquipmentModuleId
                    tg.controlModuleId = g.ControlModuleId
                    extList.Add(tg)
                Next
            End If

            Return New ObjectResult(New Response() With {.status = "OK", .data = extList.ToArray()})
        End If

        If trend Then
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                stringReply = OASTagGroups.SecureGetTrendPointGroupNames(
                    session.Username,
                    session.CryptPassword,
                    ref,
                    False)
            Else
                stringReply = CType(GetLDCData(
                    "SecureGetTrendPointGroupNames",
                    New Object() {1, "", session.CryptPassword, ref},
                    networknode,
                    ldc), String())
            End If
        Else
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                stringReply = OASTagGroups.SecureGetGroupNames(
                    session.Username,
                    session.CryptPassword,
                    ref,
                    False,
                    False)
            Else
                stringReply = CType(GetLDCData(
                    "SecureGetGroupNames",
                    New Object() {1, "", session.CryptPassword, ref},
                    networknode,
                    ldc), String())
            End If
        End If

        If stringReply Is Nothing Then Throw New RESTNetworkException()

        nameList = New List(Of String)

        ' On success, entry 0 is the status and the rest are names. For example,
        ' {"Success","A","B"} gives ["A","B"], and {"Success"} alone gives an empty array.
        If stringReply.Length > 0 AndAlso stringReply(0) = "Success" Then
            For i As Integer = 0 To stringReply.Length - 1
                If i = 0 Then Continue For
                nameList.Add(stringReply(i))
            Next
        Else
            ' Failures here only map security refusals to 401. A missing parent comes back as an
            ' error body rather than 404, unlike in update and delete.
            Dim message As String = If(stringReply.Length > 1, stringReply(1), "Error Obtaining Groups")
            If message.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            Else
                Dim errorResponse As New Response()
                errorResponse.status = "ERROR"
                errorResponse.messages = New List(Of String) From {message}
                Return New ObjectResult(errorResponse)
            End If
        End If

        Return New ObjectResult(New Response() With {.status = "OK", .data = nameList.ToArray()})
    End Function

    ''' <summary>
    ''' The reply to a failed group name lookup: 401 for a security refusal, 404 when the parent
    ''' group does not exist, else an error body. Nothing when the lookup succeeded or is empty.
    ''' </summary>
    Private Shared Function GroupNamesLookupFailure(stringReply() As String) As IActionResult
        ' An empty reply or a "Success" status gives Nothing, and the caller then goes on to its
        ' own name check.
        If stringReply.Length = 0 OrElse stringReply(0) = "Success" Then Return Nothing
        Dim lookupMessage As String = If(stringReply.Length > 1, stringReply(1), "Error obtaining Group Names")
        If lookupMessage.Contains("Invalid Security Access") Then
            Return New UnauthorizedResult()
        ElseIf lookupMessage.Contains("does not exist") Then
            Return New NotFoundResult()
        End If
        Dim lookupError As New Response()
        lookupError.status = "ERROR"
        lookupError.messages = New List(Of String) From {lookupMessage}
        Return New ObjectResult(lookupError)
    End Function

    Public Shared Function UpdateTagGroups(session As WebRESTSession, name As String, taggroup As TagGroup,
                                           Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        ' Splits the dotted name into the last segment and its parent path. For example,
        ' "Plant.Area.Line1" gives namelookup "Line1" and a path of the first 16 - 5 - 1 = 10
        ' characters, "Plant.Area". A name with no dot gives an empty path, which lists the top
        ' level.
        Dim namesplit As String() = name.Split("."c)
        Dim namelookup As String = namesplit(namesplit.Length - 1)
        Dim path As String = ""

        If namesplit.Length > 1 Then
            path = name.Substring(0, name.Length - namelookup.Length - 1)
        End If

        ' Check to see if Tag Group exists.  Otherwise return a 404
        Dim stringReply() As String

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            stringReply = OASTagGroups.SecureGetGroupNames(session.Username, session.CryptPassword, path, False, False)
        Else
            stringReply = CType(GetLDCData("SecureGetGroupNames", New Object() {1, "", session.CryptPassword, path}, networknode, ldc), String())
        End If

        If stringReply Is Nothing Then Throw New RESTNetworkException()

        Dim lookupFailure As IActionResult = GroupNamesLookupFailure(stringReply)
        If lookupFailure IsNot Nothing Then Return lookupFailure
        ' The group must appear in its parent's name list before anything is changed, so a missing
        ' group gives 404 without any rename or property call.
        If stringReply.Length > 0 AndAlso Not stringReply.Contains(namelookup) Then
            Return New NotFoundResult()
        End If

        ' A rename happens only when the body carries a non-blank name that differs from the last
        ' path segment. A blank body name means the name stays the same.
        Dim isNameChanged As Boolean = Not String.IsNullOrWhiteSpace(taggroup.name) AndAlso taggroup.name <> namelookup
        Dim fullPath As String = name

        If isNameChanged Then
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ' The rename is sent the full current dotted name plus the new name and the body's
                ' `ref`. The new location is therefore taken from the body, not from the URL path.
                stringReply = OASTagGroups.SecureRenameGroup(session.Username, session.CryptPassword, name, taggroup.name, taggroup.ref, False)
            Else
                stringReply = CType(GetLDCData("SecureRenameGroup", New Object() {1, "", session.CryptPassword, name, taggroup.name, taggroup.ref}, networknode, ldc), String())
            End If

            If stringReply Is Nothing Then Throw New RESTNetworkException()

            If stringReply.Length > 0 AndAlso stringReply(0) <> "Success" Then
                Dim message As String = If(stringReply.Length > 1, stringReply(1), "Error renaming Group")
                If message.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                Else
                    Dim errorResponse As New Response()
                    errorResponse.status = "ERROR"
                    errorResponse.messages = New List(Of String) From {message}
                    Return New ObjectResult(errorResponse)
                End If
            End If

            ' Build the new full path for extended property update
            If String.IsNullOrWhiteSpace(taggroup.ref) Then
                fullPath = taggroup.name
            Else
                fullPath = taggroup.ref & "." & taggroup.name
            End If
        End If

        ' Update extended properties if any were provided
        If HasExtendedProperties(taggroup) AndAlso
           String.IsNullOrWhiteSpace(networknode) AndAlso String.IsNullOrWhiteSpace(ldc) Then

            Dim groupInfo As GroupInfo = ConvertToGroupInfo(taggroup)
            Dim propResult As Get_GroupsResult = OASTagGroups.SecureUpdateGroupProperties(
                session.Username,
                session.CryptPassword,
                fullPath,
                groupInfo,
                False)

            ' When a rename has already succeeded, the message says so, because the rename is not
            ' rolled back.
            If Not propResult.Success Then
                Dim errorResponse As New Response()
                errorResponse.status = "ERROR"
                If isNameChanged Then
                    errorResponse.messages = New List(Of String) From {"Group renamed but failed to update extended properties: " & If(propResult.ErrorString, "Unknown error")}
                Else
                    errorResponse.messages = New List(Of String) From {If(propResult.ErrorString, "Error updating group properties")}
                End If
                Return New ObjectResult(errorResponse)
            End If

            ' Return the updated group with properties
            Dim groupResult As New TagGroup()
            ' Reports the new name after a rename and the unchanged last segment otherwise.
            groupResult.name = If(isNameChanged, taggroup.name, namelookup)
            If propResult.Groups IsNot Nothing AndAlso propResult.Groups.Length > 0 Then
                Dim g As GroupInfo = propResult.Groups(0)
                If g.Isa95Level > 0 Then groupResult.isa95Level = CType(g.Isa95Level, Isa95Level).ToString()
                If g.Isa95WorkCenterType >= 0 Then groupResult.isa95WorkCenterType = CType(g.Isa95WorkCenterType, Isa95WorkCenterType).ToString()
                If g.Isa95WorkUnitType >= 0 Then groupResult.isa95WorkUnitType = CType(g.Isa95WorkUnitType, Isa95WorkUnitType).ToString()
                groupResult.exportNameOverride = g.ExportNameOverride
                groupResult.siteId = g.SiteId
                groupResult.workUnitId = g.WorkUnitId
                groupResult.equipmentModuleId = g.EquipmentModuleId
                groupResult.controlModuleId = g.ControlModuleId
            End If

            Dim fullResponse As New Response()
            fullResponse.status = "OK"
            fullResponse.data = groupResult
            fullResponse.messages = New List(Of String) From {"UPDATE COMPLETE"}
            Return New ObjectResult(fullResponse)
        End If

        ' Return name-only response when no extended properties were provided or a remote node was targeted
        Dim minimalResponse As New Response()
        minimalResponse.status = "OK"
        minimalResponse.data = New TagGroup() With {.name = If(isNameChanged, taggroup.name, namelookup)}
        minimalResponse.messages = New List(Of String) From {"UPDATE COMPLETE"}
        Return New ObjectResult(minimalResponse)
    End Function

    ''' <summary>
    ''' Deletes group `name` under parent `ref`. It first lists the parent to return 404 when the
    ''' group is not there, then removes it and audits the removal.
    ''' </summary>
    Public Shared Function DeleteTagGroup(session As WebRESTSession, name As String, ref As String,
                                          Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult

        Dim stringReply() As String

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            stringReply = OASTagGroups.SecureGetGroupNames(session.Username, session.CryptPassword, ref, False, False)
        Else
            stringReply = CType(GetLDCData("SecureGetGroupNames", New Object() {1, "", session.CryptPassword, ref}, networknode, ldc), String())
        End If

        If stringReply Is Nothing Then Throw New RESTNetworkException()

        Dim lookupFailure As IActionResult = GroupNamesLookupFailure(stringReply)
        If lookupFailure IsNot Nothing Then Return lookupFailure
        If stringReply.Length > 0 AndAlso Not stringReply.Contains(name) Then
            Return New NotFoundResult()
        End If

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            ' Here `name` is a single segment and `ref` is the parent path, unlike update and get,
            ' which take one dotted name.
            stringReply = OASTagGroups.SecureRemoveGroup(session.Username, session.CryptPassword, name, ref, False)
        Else
            stringReply = CType(GetLDCData("SecureRemoveGroup", New Object() {1, "", session.CryptPassword, name, ref}, networknode, ldc), String())
        End If

        If stringReply Is Nothing Then Throw New RESTNetworkException()

        Dim nameList As New List(Of String)

        ' The entries after "Success" in the remove reply are passed back to the client as the
        ' response data.
        If stringReply.Length > 0 AndAlso stringReply(0) = "Success" Then
            For i As Integer = 0 To stringReply.Length - 1
                If i = 0 Then Continue For
                nameList.Add(stringReply(i))
            Next
        Else
            Dim message As String = If(stringReply.Length > 1, stringReply(1), "Error removing Group")
            If message.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            ElseIf message.Contains("does not exist") Then
                Return New NotFoundResult()
            Else
                Dim errorResponse As New Response()
                errorResponse.status = "ERROR"
                errorResponse.messages = New List(Of String) From {message}
                Return New ObjectResult(errorResponse)
            End If
        End If

        ' Audit: notify configserver that the change succeeded.
        Try
            ' Reached only after a successful remove. As in create, any exception from the audit
            ' call is swallowed.
            OASConfig.EmitGroupRemove(If(session?.Username, ""), If(name, ""))
        Catch
        End Try

        Dim deleteResponse As New Response()
        deleteResponse.status = "OK"
        deleteResponse.data = nameList.ToArray()
        deleteResponse.messages = New List(Of String) From {"DELETE COMPLETE"}
        Return New ObjectResult(deleteResponse)
    End Function


    ''' <summary>
    ''' Looks up one group by dotted name. With `ext` on the local engine it returns the engine's
    ''' stored properties; otherwise it only confirms that the name is in its parent's list.
    ''' </summary>
    Public Shared Function GetTagGroup(session As WebRESTSession, name As String,
                                        Optional networknode As String = Nothing, Optional ldc As String = Nothing, Optional ext As Boolean = False) As IActionResult

        Dim namesplit As String() = name.Split("."c)
        Dim namelookup As String = namesplit(namesplit.Length - 1)
        Dim path As String = ""

        If namesplit.Length > 1 Then
            path = name.Substring(0, name.Length - namelookup.Length - 1)
        End If

        Dim stringReply() As String

        ' Fast path: with ext on the local engine, fetch the single group
        ' directly instead of loading all groups by name.
        If ext AndAlso
           (String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc)) Then
            ' The fast path passes the full dotted name, not the split path, to `SecureGetGroup`.
            Dim nativeResult As Get_GroupsResult = OASTagGroups.SecureGetGroup(
                session.Username,
                session.CryptPassword,
                name,
                False)

            If Not nativeResult.Success Then
                ' The "does not exist" check comes before the security check, so a message
                ' containing both gives 404.
                If nativeResult.ErrorString IsNot Nothing AndAlso nativeResult.ErrorString.Contains("does not exist") Then
                    Return New NotFoundResult()
                End If
                If nativeResult.ErrorString IsNot Nothing AndAlso nativeResult.ErrorString.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult()
                End If
                Dim errResp As New Response()
                errResp.status = "ERROR"
                errResp.messages = New List(Of String) From {If(nativeResult.ErrorString, "Error Obtaining Group")}
                Return New ObjectResult(errResp)
            End If

            Dim tgNative As New TagGroup()
            ' If the engine reports success but returns no groups, the response is OK with an
            ' empty `TagGroup` instead of 404.
            If nativeResult.Groups IsNot Nothing AndAlso nativeResult.Groups.Length > 0 Then
                Dim g As GroupInfo = nativeResult.Groups(0)
                tgNative.name = g.Name
                ' `ref` is the parent path split from the request name. For example, "Plant.Line1"
                ' gives "Plant".
                tgNative.ref = path
                If g.Isa95Level > 0 Then tgNative.isa95Level = CType(g.Isa95Level, Isa95Level).ToString()
                If g.Isa95WorkCenterType >= 0 Then tgNative.isa95WorkCenterType = CType(g.Isa95WorkCenterType, Isa95WorkCenterType).ToString()
                If g.Isa95WorkUnitType >= 0 Then tgNative.isa95WorkUnitType = CType(g.Isa95WorkUnitType, Isa95WorkUnitType).ToString()
                tgNative.exportNameOverride = g.ExportNameOverride
                tgNative.siteId = g.SiteId
                tgNative.workUnitId = g.WorkUnitId
                tgNative.equipmentModuleId = g.EquipmentModuleId
                tgNative.controlModuleId = g.ControlModuleId
            End If


            Return New ObjectResult(New Response() With {.status = "OK", .data = tgNative})
        End If

        ' Otherwise use original SecureGetGroupNames
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            stringReply = OASTagGroups.SecureGetGroupNames(session.Username, session.CryptPassword, path, False, False)
        Else
            stringReply = CType(GetLDCData("SecureGetGroupNames", New Object() {1, "", session.CryptPassword, path}, networknode, ldc), String())
        End If

        If stringReply Is Nothing Then Throw New RESTNetworkException()

        If stringReply.Length > 0 AndAlso stringReply(0) = "Success" Then
            ' `Skip(1)` drops the status entry, so a group literally named "Success" is matched
            ' only against real names.
            Dim names As IEnumerable(Of String) = stringReply.Skip(1)
            If names.Contains(namelookup) Then
                Dim r As New Response()
                r.status = "OK"
                ' Without `ext`, only the name and the parent path are returned, with no extended
                ' properties.
                r.data = New TagGroup() With {.name = namelookup, .ref = path}
                Return New ObjectResult(r)
            Else
                Return New NotFoundResult()
            End If
        Else
            Dim message As String = If(stringReply.Length > 1, stringReply(1), "Error obtaining Group Names")
            ' When `MapEngineError` yields a result, that result is returned as-is; otherwise the
            ' raw message goes into an error body.
            Dim mapped As IActionResult = MapEngineError(message, True)
            If mapped IsNot Nothing Then Return mapped
            Dim errorResponse As New Response()
            errorResponse.status = "ERROR"
            errorResponse.messages = New List(Of String) From {message}
            Return New ObjectResult(errorResponse)
        End If
    End Function

End Class
End Namespace
