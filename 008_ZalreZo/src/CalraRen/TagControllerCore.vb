' Turns REST tag requests into backend tag calls and turns the backend's array replies into
' Messages.Tag objects and action results. The public entry points split a dotted path into a tag
' name and a group reference, call a private wrapper, then map the reply to OK, error, 401 or 404
' results. Replies are arrays with a status string ("Success" or "Error") at index 0, followed by
' a message or data. Reads flow through GetParameterResults, SetParameter and FillTagParameter,
' which copy reply fields into TagParameter fields by reflection. Writes flow through
' updateTagParams, which sends the non-null fields of each parameter.
Imports Microsoft.AspNetCore.Mvc

Namespace CalraRen
''' <summary>
''' Shared helpers behind the tag endpoints. Each backend call goes to the local FENREVELTags methods
''' when both networknode and ldc are blank. Otherwise it goes through RESTServiceModule.GetLDCData
''' with the method name and an argument array.
''' </summary>
Public Class TagControllerCore
    ''' <summary>
    ''' Order matters: GetTags reads slot 0 of the parameter results as "Value" and pairs slot ip
    ''' with name ip. Keep "Value" first.
    ''' </summary>
    Friend Shared ReadOnly GetTagParameterNames As String() = New String() {"Value", "HighAlarmLimit", "HighHighAlarmLimit", "LowAlarmLimit", "LowLowAlarmLimit", "ROCAlarmLimit", "DigitalAlarmLimit"}

    ''' <summary>
    ''' Must list the same names that convertType maps. A name accepted here but unknown to
    ''' convertType gives a Nothing type, and Enum.Parse then throws.
    ''' </summary>
    Private Shared Function isEnumType(enumType As String) As Boolean
        Select Case enumType
            Case "ParameterSource", "SourceValuesOnBadQuality", "ROCAlarmType", "ModbusMemoryType", "ModbusDataType",
                "TargetDestinationType", "SiemensDataType", "CANBusBlockType"
                Return True
            Case Else
                Return False
        End Select
    End Function
    Private Shared Function convertType(enumType As String) As Type
        Select Case enumType
            Case "ParameterSource"
                Return GetType(ClassParameter.ParameterSourceType)
            Case "SourceValuesOnBadQuality"
                Return GetType(ClassParameter.ValuesOnBadQualityTypes)
            Case "ROCAlarmType"
                Return GetType(ClassParameter.ROCAlarmTypes)
            Case "ModbusMemoryType"
                Return GetType(ClassParameterModbusTag.ModbusMemoryTypes)
            Case "ModbusDataType"
                Return GetType(ClassParameterModbusTag.ModbusDataTypes)
            Case "TargetDestinationType"
                Return GetType(ClassParameterTarget.TargetDestinationTypes)
            Case "SiemensDataType"
                Return GetType(ClassParameterSiemensTag.SiemensDataTypes)
            Case "CANBusBlockType"
                Return GetType(ClassParameterCANBusTag.CANBusBlockTypes)
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Parses the string form of value into the mapped enum, then returns the member's text. A
    ''' numeric string that matches no member comes back as the number. Enum.Parse sits outside the
    ''' Try, so an unknown member name throws to the caller; the Try only covers ToString. Values of
    ''' non-enum types are returned unchanged.
    ''' </summary>
    Private Shared Function resolveEnumValue(enumType As String, value As Object) As Object
        Dim result As Object = Nothing
        If isEnumType(enumType) Then
            result = [Enum].Parse(convertType(enumType), CStr(value))
            Try
                result = result.ToString()
            Catch ex As Exception
                result = Nothing
            End Try
        Else
            result = value
        End If
        Return result
    End Function
    ''' <summary>
    ''' String values are returned untouched. Other values of enum types become the member name
    ''' through Enum.GetName, which yields Nothing for an undefined number.
    ''' </summary>
    Private Shared Function resolveEnumName(enumType As String, value As Object) As Object
        If Not isEnumType(enumType) OrElse TypeOf value Is String Then
            Return value
        Else
            Return [Enum].GetName(convertType(enumType), value)
        End If
    End Function

    ''' <summary>
    ''' Makes one batched call first. On "Success" with at least four elements, index 1 is the
    ''' field-name list and index 3 holds one entry per requested parameter, copied by position;
    ''' missing trailing entries stay Nothing. On "Error" each slot receives the whole error reply,
    ''' so SetParameter later throws its message. Any other reply, including Nothing, falls back to
    ''' one call per parameter. The field names then come from the local
    ''' GetTag_ParameterType_Strings even for remote nodes. fieldNames is an output.
    ''' </summary>
    Friend Shared Function GetParameterResults(session As WebRESTSession, tagName As String, ref As String, parameters As String(),
                                     networknode As String, ldc As String, ByRef fieldNames As String()) As Object()
        Dim results As Object() = GetTag_Parameters_Values(session.Username, session.CryptPassword, parameters, tagName, ref, networknode, ldc)
        Dim values(parameters.Length - 1) As Object

        ' TryCast yields Nothing for a non-string first element, and Nothing matches neither
        ' "Success" nor "Error", so that case takes the fallback path.
        Dim res0 As String = If(results IsNot Nothing AndAlso results.Length > 0, TryCast(results(0), String), Nothing)
        If res0 = "Success" AndAlso results.Length > 3 Then
            fieldNames = CType(results(1), String())
            Dim dataVals() As Object = CType(results(3), Object())
            For i As Integer = 0 To values.Length - 1
                If i < dataVals.Length Then values(i) = dataVals(i)
            Next
        ElseIf res0 = "Error" Then
            fieldNames = Nothing
            For i As Integer = 0 To values.Length - 1
                values(i) = results
            Next
        Else
            fieldNames = FENREVELTags.GetTag_ParameterType_Strings()
            For i As Integer = 0 To values.Length - 1
                values(i) = GetTag_Parameter_Values(session.Username, session.CryptPassword, parameters(i), tagName, ref, networknode, ldc)
            Next
        End If

        Return values
    End Function

    ''' <summary>
    ''' Only a non-empty array is handled; any other result leaves the tag unchanged. param must
    ''' name a public field of Messages.TagParameters, or GetField returns Nothing and SetValue
    ''' throws. The new TagParameter is attached before the status check, so when the reply is not
    ''' "Success" the tag keeps an empty parameter and an ApplicationException carries the index 1
    ''' message.
    ''' </summary>
    Friend Shared Sub SetParameter(tag As Messages.Tag, param As String, result As Object, fieldNames As String())
        If TypeOf result Is Object() AndAlso CType(result, Object()).Length <> 0 Then
            If tag.parameters Is Nothing Then tag.parameters = New Messages.TagParameters()

            Dim mTagParameter As New Messages.TagParameter()
            CType(GetType(Messages.TagParameters).GetField(param), Reflection.FieldInfo).SetValue(tag.parameters, mTagParameter)

            Dim arr() As Object = CType(result, Object())
            If arr.Length < 2 OrElse (TryCast(arr(0), String) <> "Success") Then Throw New ApplicationException(If(arr.Length > 1, TryCast(arr(1), String), "Unknown Error."))
            ' Index 1 of a success reply is the field-value array that FillTagParameter matches
            ' against fieldNames.
            FillTagParameter(mTagParameter, CType(arr(1), Object()), fieldNames)
        End If
    End Sub
    ''' <summary>
    ''' Uses the local field-name list, for callers whose values follow that list's order.
    ''' </summary>
    Friend Shared Sub FillTagParameter(tp As Messages.TagParameter, fieldValues As Object())
        FillTagParameter(tp, fieldValues, FENREVELTags.GetTag_ParameterType_Strings())
    End Sub
    ''' <summary>
    ''' Matches by name, not position. Each name in TagParameter.paramList is looked up in
    ''' fieldNames, and that index selects the value. With fieldNames {"Value","Quality"} and
    ''' fieldValues {5, True}, the "Quality" entry receives True. Names not found, or indexes beyond
    ''' fieldValues, are skipped and leave the field as it was. Nothing input for either array does
    ''' nothing.
    ''' </summary>
    Friend Shared Sub FillTagParameter(tp As Messages.TagParameter, fieldValues As Object(), fieldNames As String())
        If fieldValues IsNot Nothing AndAlso fieldNames IsNot Nothing Then
            For Each param As String In Messages.TagParameter.paramList
                Dim index As Integer = Array.IndexOf(fieldNames, param)
                If index >= 0 AndAlso index < fieldValues.Length Then
                    Dim ourFi As Reflection.FieldInfo = GetType(Messages.TagParameter).GetField(param)
                    Dim val As Object = fieldValues(index)
                    ' Dates become milliseconds since FENREVELTime.dt1970, as a Double. A UTC date
                    ' one minute after dt1970 gives 60000. Local and Unspecified kinds both pass
                    ' through ToUniversalTime, which treats Unspecified as local time.
                    If TypeOf val Is Date Then
                        Dim dateVal As Date = CDate(val)
                        If dateVal.Kind <> DateTimeKind.Utc Then
                            val = dateVal.ToUniversalTime().Subtract(FENREVELTime.dt1970).TotalMilliseconds
                        Else
                            val = dateVal.Subtract(FENREVELTime.dt1970).TotalMilliseconds
                        End If
                    End If
                    ' SetValue does no conversion, so the field's type must accept the reply value
                    ' or the converted Double.
                    ourFi.SetValue(tp, val)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' For each public field of TagParameter holding a non-null value, queues a triple of parameter
    ''' name, field name and the value's Convert.ToString text. Convert.ToString uses the current
    ''' culture for numbers and dates. All triples go in one SetTag_Parameter_Values call keyed by
    ''' tag.path. A Nothing reply, or one whose first element is not "Success", raises
    ''' ApplicationException; an empty reply array passes.
    ''' </summary>
    Private Shared Sub updateTagParam(session As WebRESTSession, name As String, ref As String, tag As Messages.Tag, parameter As Messages.TagParameter, pname As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing)
        If parameter Is Nothing Then Return

        Dim params As New List(Of String)
        Dim props As New List(Of String)
        Dim vals As New List(Of Object)

        For Each fi As Reflection.FieldInfo In GetType(Messages.TagParameter).GetFields()
            Dim val As Object = fi.GetValue(parameter)
            If val Is Nothing Then Continue For

            Dim fival As Object = Convert.ToString(val)

            params.Add(pname)
            props.Add(fi.Name)
            vals.Add(fival)
        Next

        ' The call is made even when no field had a value, with empty arrays.
        Dim results As String() = SetTag_Parameter_Values(session.Username, session.CryptPassword, params.ToArray(), props.ToArray(), vals.ToArray(), tag.path, networknode, ldc)

        If results Is Nothing OrElse (results.Length > 0 AndAlso results(0) <> "Success") Then Throw New ApplicationException(If(results IsNot Nothing, If(results.Length > 1, results(1), "Unknown error."), "Unknown error."))
    End Sub
    ''' <summary>
    ''' Seven separate backend writes in fixed order. An exception from one stops the rest, while
    ''' writes already made stay applied. A Nothing tag.parameters writes nothing.
    ''' </summary>
    Private Shared Sub updateTagParams(session As WebRESTSession, name As String, ref As String, tag As Messages.Tag, Optional networknode As String = Nothing, Optional ldc As String = Nothing)
        If tag.parameters IsNot Nothing Then
            updateTagParam(session, name, ref, tag, tag.parameters.Value, "Value", networknode, ldc)
            updateTagParam(session, name, ref, tag, tag.parameters.HighAlarmLimit, "HighAlarmLimit", networknode, ldc)
            updateTagParam(session, name, ref, tag, tag.parameters.HighHighAlarmLimit, "HighHighAlarmLimit", networknode, ldc)
            updateTagParam(session, name, ref, tag, tag.parameters.LowAlarmLimit, "LowAlarmLimit", networknode, ldc)
            updateTagParam(session, name, ref, tag, tag.parameters.LowLowAlarmLimit, "LowLowAlarmLimit", networknode, ldc)
            updateTagParam(session, name, ref, tag, tag.parameters.DigitalAlarmLimit, "DigitalAlarmLimit", networknode, ldc)
            updateTagParam(session, name, ref, tag, tag.parameters.ROCAlarmLimit, "ROCAlarmLimit", networknode, ldc)
        End If
    End Sub
    ''' <summary>
    ''' Depth-first walk that appends ref, then recurses into each child group name with a dotted
    ''' path. With ref "A" and reply {"Success","B","C"}, glist gets "A", then the "A.B" subtree,
    ''' then the "A.C" subtree. A blank ref is not added, and its children are used as bare names. A
    ''' reply not starting with "Success" stops that branch, and a Nothing reply adds no children.
    ''' </summary>
    Private Shared Sub getRecurseGroups(glist As List(Of String), un As String, pw As String, ref As String, networknode As String, ldc As String)
        If Not String.IsNullOrWhiteSpace(ref) Then glist.Add(ref)
        Dim grps As String()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            grps = FENREVELTagGroups.SecureGetGroupNames(un, pw, ref, False, False)
        Else
            grps = CType(RESTServiceModule.GetLDCData("SecureGetGroupNames", {1, "", pw, ref}, networknode, ldc), String())
        End If
        If grps IsNot Nothing Then
            Dim i As Integer = -1
            For Each grp As String In grps
                i = i + 1

                If i = 0 Then
                    If grp <> "Success" Then
                        'Error condition.  We don't log to server because this is not the server.
                        Exit For
                    End If
                Else
                    'Next item
                    Dim sg As String = If(String.IsNullOrWhiteSpace(ref), grp, ref & "." & grp)
                    getRecurseGroups(glist, un, pw, sg, networknode, ldc)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' A username equal to "" throws; VB string equality also treats Nothing as "". The reply's
    ''' index 0 is a status, and later elements are tag names, as GetTags reads them.
    ''' </summary>
    Private Shared Function GetTagNames(un As String, pw As String, ref As String, Optional recurse As Boolean = False, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String()
        If un = "" Then Throw New System.UnauthorizedAccessException()
        Dim myOpcTagNames As String()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            myOpcTagNames = FENREVELTags.SecureGetTagNames(un, pw, ref, recurse, False, False)
        Else
            ' The remote call receives the recurse flag as the text "true" or "false".
            Dim srecurse As String = CStr(IIf(recurse, "true", "false"))
            myOpcTagNames = CType(RESTServiceModule.GetLDCData("SecureGetTagNames", {2, "", pw, ref, srecurse}, networknode, ldc), String())
        End If

        Return myOpcTagNames
    End Function
    Private Shared Function RemoveTag(un As String, pw As String, tag As String, ref As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String()
        If un = "" Then Throw New System.UnauthorizedAccessException()
        Dim RemoveTagResult As String()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            RemoveTagResult = FENREVELTags.SecureRemoveTag(un, pw, tag, ref, False, False)
        Else
            RemoveTagResult = CType(RESTServiceModule.GetLDCData("SecureRemoveTag", {1, "", pw, tag, ref}, networknode, ldc), String())
        End If
        Return RemoveTagResult
    End Function
    ''' <summary>
    ''' Splits the dotted tag into its last segment and the joined rest: "Plant.Line1.Temp" gives
    ''' tagName "Temp" and ref "Plant.Line1"; a path without dots leaves ref "". The local call
    ''' stamps the write with UtcNow or Now depending on ModuleCommon.TimeStampIsUTC.
    ''' </summary>
    Private Shared Function SetTag_Parameter_Values(un As String, pw As String, params As String(), props As String(), vals As Object(), tag As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String()
        If un = "" Then Throw New System.UnauthorizedAccessException()
        Dim ref As String = ""
        Dim tagName As String = ""
        Dim stag As String() = tag.Split(".")
        tagName = stag(stag.Length - 1)
        Dim sref As New List(Of String)
        If stag.GetLength(0) > 1 AndAlso stag.Length > 1 Then
            For i = 0 To stag.GetLength(0) - 2
                sref.Add(stag(i))
            Next
            ref = String.Join(".", sref.ToArray())
        End If
        Dim SetTag_Parameter_ValueResult As String()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            SetTag_Parameter_ValueResult = FENREVELTags.SecureSetTag_Parameter_Values(un, pw, params, props, vals, tagName, ref, 2, False, If(ModuleCommon.TimeStampIsUTC, DateTime.UtcNow, DateTime.Now), False)
        Else
            SetTag_Parameter_ValueResult = CType(RESTServiceModule.GetLDCData("SecureSetTag_Parameter_Values", {2, "", pw, params, props, vals, tagName, ref, 2}, networknode, ldc), String())
        End If
        Return SetTag_Parameter_ValueResult
    End Function
    ''' <summary>
    ''' Single-parameter read used by the fallback loop in GetParameterResults; the reply is
    ''' returned as is.
    ''' </summary>
    Private Shared Function GetTag_Parameter_Values(un As String, pw As String, param As String, tag As String, ref As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As Object()
        If un = "" Then Throw New System.UnauthorizedAccessException()
        Dim GetTag_Parameter_ValuesResult As Object()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            GetTag_Parameter_ValuesResult = FENREVELTags.SecureGetTag_Parameter_Values(un, pw, param, tag, ref, 3, False)
        Else
            GetTag_Parameter_ValuesResult = RESTServiceModule.GetLDCData("SecureGetTag_Parameter_Values", {2, "", pw, param, tag, ref, 3, False}, networknode, ldc)
        End If
        Return GetTag_Parameter_ValuesResult
    End Function
    ''' <summary>
    ''' Batched read whose reply layout GetParameterResults unpacks; a blank username throws before
    ''' any call.
    ''' </summary>
    Private Shared Function GetTag_Parameters_Values(un As String, pw As String, parameters As String(), tag As String, ref As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As Object()
        If un = "" Then Throw New System.UnauthorizedAccessException()
        Dim GetTag_Parameters_ValuesResult As Object()
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            GetTag_Parameters_ValuesResult = FENREVELTags.SecureGetTag_Parameters_Values(un, pw, parameters, tag, ref, 3, False)
        Else
            GetTag_Parameters_ValuesResult = RESTServiceModule.GetLDCData("SecureGetTag_Parameters_Values", {1, "", pw, parameters, tag, ref, 3}, networknode, ldc)
        End If
        Return GetTag_Parameters_ValuesResult
    End Function
    ''' <summary>
    ''' The local call passes param and paramtype through, and the reply comes back untyped as
    ''' Object.
    ''' </summary>
    Private Shared Function GetTag_Parameter_Value(un As String, pw As String, param As String, paramtype As String, tag As String, ref As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As Object
        If un = "" Then Throw New System.UnauthorizedAccessException()
        Dim GetTag_Parameter_ValueResult As Object
        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            GetTag_Parameter_ValueResult = FENREVELTags.SecureGetTag_Parameter_Value(un, pw, param, paramtype, tag, ref, False)
        Else
            GetTag_Parameter_ValueResult = RESTServiceModule.GetLDCData("SecureGetTag_Parameter_Value", {1, "", pw, "Value", "Value", tag, ref, False}, networknode, ldc)
        End If
        Return GetTag_Parameter_ValueResult
    End Function

    ''' <summary>
    ''' "Area.Pump1" gives name "Pump1" and ref "Area"; a path without dots gives ref "". A Nothing
    ''' reply throws RESTNetworkException. A failure message containing "Invalid Security Access"
    ''' gives 401. Other failures give an ObjectResult whose body has status "ERROR". On success the
    ''' parameters are written; an exception there reaches the caller after the tag already exists.
    ''' </summary>
    Public Shared Function CreateTag(session As WebRESTSession, tag As Messages.Tag, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim AddTagResult As String()
        Dim myOpcTagName As String = ""
        Dim myOpcTagRef As String = ""
        Dim sTag As String() = tag.path.Split("."c)
        myOpcTagName = sTag(sTag.Length - 1)
        If sTag.Length > 1 Then
            Dim sref As New List(Of String)
            For i = 0 To sTag.Length - 2
                sref.Add(sTag(i))
            Next
            myOpcTagRef = String.Join(".", sref.ToArray())
        End If

        If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
            AddTagResult = FENREVELTags.SecureAddTag(session.Username, session.CryptPassword, myOpcTagName, myOpcTagRef, False, False)
        Else
            AddTagResult = CType(RESTServiceModule.GetLDCData("SecureAddTag", {1, "", session.CryptPassword, myOpcTagName, myOpcTagRef}, networknode, ldc), String())
        End If

        ' Built before the outcome is known and reused for the error body, so failures still
        ' return through ObjectResult.
        Dim legacyResp As New Messages.Response With {
            .status = "OK",
            .messages = New List(Of String)(New String() {"CREATE COMPLETE", "This legacy method will be deprecated, use /tag endpoint for future calls"})
        }

        If AddTagResult Is Nothing Then
            Throw New RESTNetworkException()
        ElseIf AddTagResult(0) <> "Success" Then
            ' The failure branch reads index 1 as the message, so an error reply needs at least
            ' two elements.
            Dim msg As String = AddTagResult(1)
            If msg.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            Else
                legacyResp.status = "ERROR"
                legacyResp.messages = New List(Of String)(New String() {msg})
            End If
        Else
            updateTagParams(session, myOpcTagName, myOpcTagRef, tag, networknode, ldc)
        End If

        Return New ObjectResult(legacyResp)
    End Function
    ''' <summary>
    ''' Checks existence by listing the parent group without recursion and comparing each returned
    ''' element to the tag name. An "Error" reply carrying "Invalid Security Access" gives 401.
    ''' Other error replies fall into the search and usually end as 404. A found tag has its
    ''' parameters written, and a failed write propagates as an exception rather than an ERROR body.
    ''' </summary>
    Public Shared Function UpdateTag(session As WebRESTSession, tag As Messages.Tag, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim myOpcTagName As String = ""
        Dim myOpcTagRef As String = ""
        Dim sTag As String() = tag.path.Split("."c)
        myOpcTagName = sTag(sTag.Length - 1)
        If sTag.Length > 1 Then
            Dim sref As New List(Of String)
            For i = 0 To sTag.Length - 2
                sref.Add(sTag(i))
            Next
            myOpcTagRef = String.Join(".", sref.ToArray())
        End If
        Dim myOpcTagNames As String() = GetTagNames(session.Username, session.CryptPassword, myOpcTagRef, False, networknode, ldc)
        If myOpcTagNames Is Nothing Then
            Throw New RESTNetworkException()
        ElseIf myOpcTagNames(0) = "Error" AndAlso myOpcTagNames(1).Contains("Invalid Security Access") Then
            Return New UnauthorizedResult()
        Else
            Dim tagFound As Boolean = False
            For Each otn As String In myOpcTagNames
                If otn = myOpcTagName Then
                    tagFound = True
                    Exit For
                End If
            Next
            If Not tagFound Then
                Return New NotFoundResult
            Else
                Dim legacyResp As New Messages.Response With {
                    .status = "OK",
                    .messages = New List(Of String)(New String() {"UPDATE COMPLETE", "This legacy method will be deprecated, use /tag endpoint for future calls"})
                }
                updateTagParams(session, myOpcTagName, myOpcTagRef, tag, networknode, ldc)
                Return New ObjectResult(legacyResp)
            End If
        End If
    End Function
    ''' <summary>
    ''' Lists the parent group and returns 404 when the name is absent. Otherwise it removes the
    ''' tag, mapping "Invalid Security Access" to 401, "does not exist" to 404, and other failures
    ''' to an ERROR body. Unlike UpdateTag, a security error while listing is not checked separately
    ''' and usually ends as 404.
    ''' </summary>
    Public Shared Function DeleteTag(session As WebRESTSession, path As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim myOpcTagName As String = ""
        Dim myOpcTagRef As String = ""
        Dim sTag As String() = path.Split("."c)
        myOpcTagName = sTag(sTag.Length - 1)
        ' "A.B.Tag" gives ref = first 7 - 3 - 1 = 3 characters = "A.B", the same result as joining
        ' the leading segments.
        If sTag.Length > 1 Then myOpcTagRef = path.Substring(0, path.Length - myOpcTagName.Length - 1)

        Dim myOpcTagNames As String() = GetTagNames(session.Username, session.CryptPassword, myOpcTagRef, False, networknode, ldc)
        If myOpcTagNames Is Nothing Then
            Throw New RESTNetworkException()
        Else
            Dim tagFound As Boolean = False
            For Each otn As String In myOpcTagNames
                If otn = myOpcTagName Then
                    tagFound = True
                    Exit For
                End If
            Next
            If Not tagFound Then
                Return New NotFoundResult
            Else
                Dim RemoveTagResult As String() = RemoveTag(session.Username, session.CryptPassword, myOpcTagName, myOpcTagRef, networknode, ldc)
                Dim legacyResp As New Messages.Response With {
                .status = "OK",
                .messages = New List(Of String)(New String() {"DELETE COMPLETE", "This legacy method will be deprecated, use /tag endpoint for future calls"})
            }

                If RemoveTagResult Is Nothing Then
                    Throw New RESTNetworkException()
                ElseIf RemoveTagResult(0) <> "Success" Then
                    Dim msg As String = RemoveTagResult(1)
                    If msg.Contains("Invalid Security Access") Then
                        Return New UnauthorizedResult()
                    ElseIf msg.Contains("does not exist") Then
                        Return New NotFoundResult()
                    Else
                        legacyResp.status = "ERROR"
                        legacyResp.messages = New List(Of String)(New String() {msg})
                    End If
                End If

                Return New ObjectResult(legacyResp)
            End If
        End If
    End Function

    ''' <summary>
    ''' Rename an existing tag while keeping its group path.
    ''' </summary>
    Public Shared Function RenameTag(session As WebRESTSession, oldPath As String, newName As String, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        ' Blank inputs are rejected with 400 and a message body before any backend call.
        If String.IsNullOrWhiteSpace(oldPath) OrElse String.IsNullOrWhiteSpace(newName) Then
            Dim badResp As New Messages.Response With {.status = "ERROR"}
            badResp.messages = New List(Of String)(New String() {"oldPath and newName are required"})
            Return New BadRequestObjectResult(badResp)
        End If

        ' Only the local backend is handled; any networknode or ldc gives 400.
        If Not String.IsNullOrWhiteSpace(networknode) OrElse Not String.IsNullOrWhiteSpace(ldc) Then
            Dim remoteResp As New Messages.Response With {.status = "ERROR"}
            remoteResp.messages = New List(Of String)(New String() {"Remote-node tag rename is not yet supported"})
            Return New ObjectResult(remoteResp) With {.StatusCode = 400}
        End If

        ' Compute parentRef + newRef from oldPath + newName
        Dim sTag As String() = oldPath.Split("."c)
        Dim currentName As String = sTag(sTag.Length - 1)
        Dim parentRef As String = ""
        ' "Area.Pump1" with newName "Pump2" gives parentRef "Area" and newRef "Area.Pump2".
        ' newName is appended as given, so dots inside it add deeper segments.
        If sTag.Length > 1 Then parentRef = oldPath.Substring(0, oldPath.Length - currentName.Length - 1)
        Dim newRef As String = If(parentRef = "", newName, parentRef & "." & newName)

        ' Takes the full old path and the full new path rather than a name and a group reference.
        Dim renameResult As String() = FENREVELTags.SecureRenameTag(session.Username, session.CryptPassword, oldPath, newRef, False)

        Dim renameResp As New Messages.Response With {.status = "OK"}
        renameResp.messages = New List(Of String)(New String() {"RENAME COMPLETE"})

        ' Same mapping as CreateTag: Nothing throws, a security message gives 401, and other
        ' failures give an ERROR body.
        If renameResult Is Nothing Then
            Throw New RESTNetworkException()
        ElseIf renameResult(0) <> "Success" Then
            Dim msg As String = renameResult(1)
            If msg.Contains("Invalid Security Access") Then
                Return New UnauthorizedResult()
            Else
                renameResp.status = "ERROR"
                renameResp.messages = New List(Of String)(New String() {msg})
            End If
        End If

        ' Report the rename to the configuration (best-effort)
        If renameResp.status = "OK" Then
            Try
                Dim changeBy As String = If(session IsNot Nothing, session.Username, Nothing)
                If changeBy Is Nothing Then changeBy = ""
                FENREVELConfig.EmitTagRename(changeBy, oldPath, newRef)
            Catch
                ' Best-effort only
            End Try
        End If

        Return New ObjectResult(renameResp)
    End Function

    ''' <summary>
    ''' With path given, checks both permissions and queries the single tag ref.path, which is not
    ''' looked up first; a missing tag shows up as 404 from the catch below. Otherwise it collects
    ''' groups, recursively or just ref, and lists each group's tag names with the group prefixed.
    ''' For each tag it reads parameters and fills timestamp, value, quality and type. An exception
    ''' while reading any one tag returns 404 for the whole request.
    ''' </summary>
    Public Shared Function GetTags(session As WebRESTSession, Optional ref As String = "", Optional path As String = Nothing, Optional recurse As Boolean = False,
                   Optional params As Boolean = False, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
        Dim bNotFoundError As Boolean = False
        Dim taglist As String() = Nothing
        If Not String.IsNullOrWhiteSpace(path) Then
            ' This is a search request, and "recurse" value will be ignored
            Dim myMsg As String = ""
            ' Or evaluates both checks, and failing either one raises RESTUnauthorizedException.
            If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagParameter", myMsg, False) Or Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagNames", myMsg, False) Then Throw New RESTUnauthorizedException()
            path = If(Not String.IsNullOrWhiteSpace(ref), ref & "." & path.Trim(), path.Trim)
            taglist = {path}
        Else
            ' Do we need to recurse?
            Dim grplist As New List(Of String)
            If recurse Then
                getRecurseGroups(grplist, session.Username, session.CryptPassword, ref, networknode, ldc)
            Else
                grplist.Add(If(String.IsNullOrWhiteSpace(ref), "", ref))
            End If
            ' Find all the tags in group list
            Dim alltags As New List(Of String)
            For Each grp In grplist
                Dim chk As String() = GetTagNames(session.Username, session.CryptPassword, grp, False, networknode, ldc)
                ' Index 0 is skipped as the status. Names from a blank group get no prefix, so a
                ' blank ref yields bare tag names.
                If chk IsNot Nothing AndAlso chk.Count <> 0 Then
                    For i = 0 To chk.Length - 1
                        If i <> 0 Then
                            ' First element is generally "Success"
                            Dim sg As String = If(String.IsNullOrWhiteSpace(grp), "", grp & ".")
                            alltags.Add(sg & chk(i))
                        End If
                    Next
                    ' Reassigned from the growing alltags after each answering group, so it ends
                    ' with the tags of all such groups. If no group answers, it stays Nothing and
                    ' the request returns 404.
                    taglist = alltags.ToArray()
                End If
            Next
        End If

        If bNotFoundError Or taglist Is Nothing OrElse taglist.Length = 0 Then
            Return New NotFoundResult
        Else
            Dim tagout As New List(Of Messages.Tag)
            Dim usCultureInfo As Globalization.CultureInfo = New Globalization.CultureInfo(1033, True)
            For Each t In taglist
                Dim mt As New Messages.Tag()
                ' The name "return_defaults" is still queried by name, but it is reported with an
                ' empty path.
                If t = "return_defaults" Then
                    mt.path = ""
                Else
                    mt.path = t
                End If
                Dim xp As String() = t.Split("."c)
                Dim tName As String = xp(xp.Length - 1)
                Dim tRef As String = ""
                If xp.Length > 1 Then tRef = t.Substring(0, t.Length - tName.Length - 1)

                ' Without params only "Value" is fetched, so slot 0 always holds the Value result.
                Dim tParams As String() = If(params, GetTagParameterNames, New String() {"Value"})
                Dim paramNames As String() = Nothing
                Dim paramResponses As Object() = Nothing
                Try
                    paramResponses = GetParameterResults(session, tName, tRef, tParams, networknode, ldc, paramNames)
                    ' Value is filled first because the fields below read it; a failed reply
                    ' throws here and the catch returns 404.
                    SetParameter(mt, "Value", paramResponses(0), paramNames)
                Catch ex As Exception
                    Return New NotFoundResult()
                End Try

                ' A Nothing TimeStamp becomes 0, and CBool turns a Nothing Quality into False.
                mt.timestamp = CDbl(If(mt.parameters.Value.TimeStamp, 0))
                mt.value = mt.parameters.Value.Value
                mt.quality = CBool(mt.parameters.Value.Quality)

                ' A string DataType is kept as text, and an Integer becomes its decimal text; any
                ' other type leaves mt.type unset.
                If TypeOf mt.parameters.Value.DataType Is String Then
                    mt.type = CType(mt.parameters.Value.DataType, String)
                ElseIf TypeOf mt.parameters.Value.DataType Is Integer Then
                    mt.type = CStr(CType(mt.parameters.Value.DataType, Integer))
                End If

                If params Then
                    ' Starts at 1 because Value is already set; names and responses share indexes
                    ' from GetTagParameterNames.
                    For ip = 1 To tParams.Length - 1
                        SetParameter(mt, tParams(ip), paramResponses(ip), paramNames)
                    Next
                Else
                    ' Dropped when parameters were not requested, so the output carries only the
                    ' top-level fields.
                    mt.parameters = Nothing
                End If

                tagout.Add(mt)
            Next

            Return New ObjectResult(tagout)
        End If

    End Function

    ''' <summary>
    ''' Requires only the "GetTagParameter" permission and answers from the local
    ''' FENREVELTags.GetParameterNames for path.
    ''' </summary>
    Public Shared Function GetTagParams(session As WebRESTSession, Optional path As String = Nothing, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As String()
        Dim myMsg As String = ""
        If Not FENREVELUsers.ValidUserID(session.Username, session.CryptPassword, "GetTagParameter", myMsg, False) Then Throw New RESTUnauthorizedException()
        Return FENREVELTags.GetParameterNames(path)
    End Function
End Class
End Namespace
