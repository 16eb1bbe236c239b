' Handles REST create, update and read of tag configurations, working locally through FENREVELTags
' when neither networknode nor ldc is given and otherwise through RESTServiceModule.GetLDCData
' with the same method name. For writes, each Messages.Tags is flattened by GetTagValues into its
' name/value array, and one SecureSetTagProperties call is sent; the first element of the string
' reply then picks an OK, ERROR or 401 result. UpdateTag may first rename the tag through
' SecureRenameTag and then sets properties on the new path. GetTagProperties reads heading/row
' arrays, maps headings back to REST names and fills Tags objects, handing the oBIX columns to
' ReadoBIXFields. All members are Shared and keep no state between calls.
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.CalraRen.Messages


Namespace CalraRen
    Partial Public Class TagsControllerCore

        ''' <summary>
        ''' All tags go in a single set call, so the caller gets one response for the whole batch.
        ''' An empty list returns an ERROR body without a status code being set on the ObjectResult.
        ''' </summary>
        Public Shared Function CreateTags(session As WebRESTSession, tags As List(Of ZalreZo.CalraRen.Messages.Tags), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            If tags.Count < 1 Then
                Dim errorResponse = New ZalreZo.CalraRen.Messages.Response With {
                    .status = "ERROR",
                    .messages = New List(Of String) From {"NO TAGS DEFINED"}
                }
                Return New ObjectResult(errorResponse)
            End If

            Dim newTags = GetTagValues(tags)

            Dim setResult() As String
            ' The local engine is used only when both networknode and ldc are blank; if either one
            ' is set, the call is routed remotely with its arguments packed positionally into an
            ' object array.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                setResult = FENREVELTags.SecureSetTagProperties(session.Username, session.CryptPassword, newTags, True, False, "")
            Else
                setResult = RESTServiceModule.GetLDCData("SecureSetTagProperties", {2, "", session.CryptPassword, newTags, True}, networknode, ldc)
            End If

            ' The response starts as OK and is changed to ERROR only if the reply reports a
            ' failure.
            Dim response = New ZalreZo.CalraRen.Messages.Response With {
                .status = "OK",
                .messages = New List(Of String) From {"CREATE COMPLETE"}
            }

            ' A Nothing reply means no answer came back at all, and it is raised as
            ' RESTNetworkException rather than returned as a response.
            If setResult Is Nothing Then
                Throw New RESTNetworkException
            End If
            ' Any first element other than exactly "Success" counts as failure, and the message is
            ' read from element 1. Security failures become a bare 401; other failures are
            ' returned as an ERROR body that carries the engine text.
            If setResult(0) <> "Success" Then
                Dim errMsg As String = setResult(1)
                If errMsg.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                Else
                    response.status = "ERROR"
                    response.messages = New List(Of String) From {errMsg}
                End If
            End If

            Return New ObjectResult(response)
        End Function

        ''' <summary>
        ''' Copies the six oBIX columns of one row into the dedicated Value_oBIX_* properties
        ''' instead of the generic Properties bag. A column that is absent or a Nothing cell leaves
        ''' the property unchanged. For example, if "Value - oBIX Field" maps to 7 and
        ''' localValues(7) is "x", d.Value_oBIX_Field becomes "x". The indexes in
        ''' localNamesAndIndexes must lie within localValues, because no length check is made here.
        ''' </summary>
        Friend Shared Sub ReadoBIXFields(d As ZalreZo.CalraRen.Messages.Tags, localNamesAndIndexes As Dictionary(Of String, Object), localValues() As Object)
            Dim readValueIndex As Integer
            If localNamesAndIndexes.ContainsKey("Value - oBIX Href") Then
                readValueIndex = CInt(localNamesAndIndexes("Value - oBIX Href"))
                If localValues(readValueIndex) IsNot Nothing Then d.Value_oBIX_Href = localValues(readValueIndex)
            End If
            If localNamesAndIndexes.ContainsKey("Value - oBIX Field") Then
                readValueIndex = CInt(localNamesAndIndexes("Value - oBIX Field"))
                If localValues(readValueIndex) IsNot Nothing Then d.Value_oBIX_Field = localValues(readValueIndex)
            End If
            If localNamesAndIndexes.ContainsKey("Value - oBIX Value Child") Then
                readValueIndex = CInt(localNamesAndIndexes("Value - oBIX Value Child"))
                If localValues(readValueIndex) IsNot Nothing Then d.Value_oBIX_ValueChild = localValues(readValueIndex)
            End If
            If localNamesAndIndexes.ContainsKey("Value - oBIX Write Method") Then
                readValueIndex = CInt(localNamesAndIndexes("Value - oBIX Write Method"))
                If localValues(readValueIndex) IsNot Nothing Then d.Value_oBIX_WriteMethod = localValues(readValueIndex)
            End If
            If localNamesAndIndexes.ContainsKey("Value - oBIX Write Operation") Then
                readValueIndex = CInt(localNamesAndIndexes("Value - oBIX Write Operation"))
                If localValues(readValueIndex) IsNot Nothing Then d.Value_oBIX_WriteOperation = localValues(readValueIndex)
            End If
            If localNamesAndIndexes.ContainsKey("Value - oBIX Override Duration") Then
                readValueIndex = CInt(localNamesAndIndexes("Value - oBIX Override Duration"))
                If localValues(readValueIndex) IsNot Nothing Then d.Value_oBIX_OverrideDuration = localValues(readValueIndex)
            End If
        End Sub

        ''' <summary>
        ''' Each tag becomes one element holding its GetNamesAndValues array, in input order, so the
        ''' result is an array of arrays. An empty list gives an empty array.
        ''' </summary>
        Public Shared Function GetTagValues(tags As List(Of ZalreZo.CalraRen.Messages.Tags)) As Object()
            Dim newTags As New List(Of Object)
            For Each tag In tags
                Dim tagValues As Object() = tag.GetNamesAndValues
                newTags.Add(tagValues)
            Next
            Return newTags.ToArray
        End Function

        ''' <summary>
        ''' CreateTag follows the same set path as CreateTags for one tag. A non-Nothing name
        ''' overrides tag.TagName and changes the object that was passed in.
        ''' </summary>
        Public Shared Function CreateTag(session As WebRESTSession, name As String, tag As ZalreZo.CalraRen.Messages.Tags, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            If tag Is Nothing Then
                Dim errorResponse = New ZalreZo.CalraRen.Messages.Response With {
                    .status = "ERROR",
                    .messages = New List(Of String) From {"TAG NOT DEFINED"}
                }
                Return New ObjectResult(errorResponse)
            End If

            Dim tagname As String
            If name Is Nothing Then
                tagname = tag.TagName
            Else
                tagname = name
                tag.TagName = name
            End If

            Dim tags As New List(Of ZalreZo.CalraRen.Messages.Tags)
            tags.Add(tag)

            ' A one-element list is used so that the payload has the same array-of-arrays shape as
            ' the batch calls.
            Dim newTags = GetTagValues(tags)

            Dim setResult() As String
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                setResult = FENREVELTags.SecureSetTagProperties(session.Username, session.CryptPassword, newTags, True, False, "")
            Else
                setResult = RESTServiceModule.GetLDCData("SecureSetTagProperties", {2, "", session.CryptPassword, newTags, True}, networknode, ldc)
            End If

            Dim response = New ZalreZo.CalraRen.Messages.Response With {
                .status = "OK",
                .messages = New List(Of String) From {"CREATE COMPLETE"}
            }

            If setResult Is Nothing Then
                Throw New RESTNetworkException
            End If
            If setResult(0) <> "Success" Then
                Dim errMsg As String = setResult(1)
                If errMsg.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                Else
                    response.status = "ERROR"
                    response.messages = New List(Of String) From {errMsg}
                End If
            End If

            ' The add notification is sent only after a successful set. Any exception it throws is
            ' logged so that the response stays OK.
            If response.status = "OK" Then
                Try
                    ' Empty strings stand in for a missing username or tag name so that the
                    ' notification call always gets string arguments.
                    FENREVELConfig.EmitTagAdd(If(session?.Username, ""), If(tagname, ""), "")
                Catch ex As Exception
                    FENREVELLogs.LogError("TagsControllerCore: CreateTag: EmitTagAdd failed for """ & If(tagname, "") & """: " & ex.Message)
                End Try
            End If

            Return New ObjectResult(response)
        End Function

        ''' <summary>
        ''' UpdateTags matches CreateTags except for its success message; it does no rename and
        ''' sends no notification.
        ''' </summary>
        Public Shared Function UpdateTags(session As WebRESTSession, tags As List(Of ZalreZo.CalraRen.Messages.Tags), Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            If tags.Count < 1 Then
                Dim errorResponse = New ZalreZo.CalraRen.Messages.Response With {
                    .status = "ERROR",
                    .messages = New List(Of String) From {"NO TAGS DEFINED"}
                }
                Return New ObjectResult(errorResponse)
            End If

            Dim newTags = GetTagValues(tags)

            Dim setResult() As String
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                setResult = FENREVELTags.SecureSetTagProperties(session.Username, session.CryptPassword, newTags, True, False, "")
            Else
                setResult = RESTServiceModule.GetLDCData("SecureSetTagProperties", {2, "", session.CryptPassword, newTags, True}, networknode, ldc)
            End If

            Dim response = New ZalreZo.CalraRen.Messages.Response With {
                .status = "OK",
                .messages = New List(Of String) From {"UPDATE COMPLETE"}
            }

            If setResult Is Nothing Then
                Throw New RESTNetworkException
            End If
            If setResult(0) <> "Success" Then
                Dim errMsg As String = setResult(1)
                If errMsg.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                Else
                    response.status = "ERROR"
                    response.messages = New List(Of String) From {errMsg}
                End If
            End If

            Return New ObjectResult(response)
        End Function

        ''' <summary>
        ''' Here name is the tag's current path and tag.TagName is the desired path; a difference
        ''' between them in the last segment triggers a rename before the properties are set.
        ''' </summary>
        Public Shared Function UpdateTag(session As WebRESTSession, name As String, tag As ZalreZo.CalraRen.Messages.Tags, Optional networknode As String = Nothing, Optional ldc As String = Nothing) As IActionResult
            If tag Is Nothing Then
                Dim errorResponse = New ZalreZo.CalraRen.Messages.Response With {
                    .status = "ERROR",
                    .messages = New List(Of String) From {"TAG NOT DEFINED"}
                }
                Return New ObjectResult(errorResponse)
            End If

            ' With no name, tag.TagName is used as given. With a name and a blank TagName, TagName
            ' takes the name, so the two paths match and no rename happens.
            If name Is Nothing Then
            ElseIf String.IsNullOrWhiteSpace(tag.TagName) Then
                tag.TagName = name
            End If

            ' Rename when the path changes: `name` is the current tag path and
            ' TagName is the destination. Moving a tag between groups is rejected;
            ' a change in the last segment of the path is a rename.
            If Not String.IsNullOrWhiteSpace(name) AndAlso Not String.IsNullOrWhiteSpace(tag.TagName) Then
                ' The tag is split at its last dot. For example, "Plant.Pumps.P1" gives oldTag
                ' "P1" and oldGroup "Plant.Pumps", while a path with no dot, such as "P1", gives
                ' the group "".
                Dim oldParts() As String = name.Split("."c)
                Dim oldTag As String = oldParts(oldParts.Length - 1)
                ' Taking the tag length plus one for the dot off the full length leaves the group
                ' prefix: 14 - 2 - 1 = 11 gives "Plant.Pumps".
                Dim oldGroup As String = If(oldParts.Length > 1, name.Substring(0, name.Length - oldTag.Length - 1), "")
                Dim newParts() As String = tag.TagName.Split("."c)
                Dim newTag As String = newParts(newParts.Length - 1)
                Dim newGroup As String = If(newParts.Length > 1, tag.TagName.Substring(0, tag.TagName.Length - newTag.Length - 1), "")

                ' The comparison is ordinal, so it is case-sensitive. "Plant.Pumps.P1" renamed to
                ' "Plant.P2" or "plant.Pumps.P2" is rejected with 400 before anything changes.
                If Not String.Equals(oldGroup, newGroup, StringComparison.Ordinal) Then
                    Dim errorResponse = New ZalreZo.CalraRen.Messages.Response With {
                        .status = "ERROR",
                        .messages = New List(Of String) From {"Moving a tag between groups is not supported. The group in TagName (""" & newGroup & """) must match the tag's existing group (""" & oldGroup & """)."}
                    }
                    Return New ObjectResult(errorResponse) With {.StatusCode = 400}
                End If

                ' If only the last segment differs, it is a rename. If the paths are equal,
                ' control goes straight to the property set.
                If Not String.Equals(oldTag, newTag, StringComparison.Ordinal) Then
                    ' Renames are carried out only on the local engine; a remote request returns
                    ' 400 before the engine is called.
                    If Not String.IsNullOrWhiteSpace(networknode) OrElse Not String.IsNullOrWhiteSpace(ldc) Then
                        Dim errorResponse = New ZalreZo.CalraRen.Messages.Response With {
                            .status = "ERROR",
                            .messages = New List(Of String) From {"Remote-node tag rename is not yet supported"}
                        }
                        Return New ObjectResult(errorResponse) With {.StatusCode = 400}
                    End If

                    ' The destination is the new name within the existing group.
                    ' For top-level tags (no group), send the bare tag name.
                    Dim destSegment As String = If(oldGroup = "", newTag, oldGroup & "." & newTag)
                    ' The rename runs before the set, so the properties that follow apply to the
                    ' renamed tag. A later failed set does not undo the rename.
                    Dim renameResult() As String = FENREVELTags.SecureRenameTag(session.Username, session.CryptPassword, name, destSegment, False)

                    If renameResult Is Nothing Then Throw New RESTNetworkException
                    ' A missing message falls back to a fixed text. MapEngineError may supply its
                    ' own result; when it returns Nothing, the engine text is sent back as an
                    ' ERROR body.
                    If renameResult(0) <> "Success" Then
                        Dim engineMsg As String = If(renameResult.Length > 1, renameResult(1), "Error renaming tag")
                        Dim mapped As IActionResult = RESTServiceModule.MapEngineError(engineMsg, False)
                        If mapped IsNot Nothing Then Return mapped
                        Dim errorResponse = New ZalreZo.CalraRen.Messages.Response With {
                            .status = "ERROR",
                            .messages = New List(Of String) From {engineMsg}
                        }
                        Return New ObjectResult(errorResponse)
                    End If
                    ' A failure to send the notification is only logged, because the rename has
                    ' already been applied.
                    Try
                        FENREVELConfig.EmitTagRename(If(session?.Username, ""), name, destSegment)
                    Catch ex As Exception
                        FENREVELLogs.LogError("TagsControllerCore: UpdateTag: EmitTagRename failed for """ & name & """ -> """ & destSegment & """: " & ex.Message)
                    End Try
                    ' The rename is applied: point tag.TagName at the new full path
                    ' for the set call that follows.
                    tag.TagName = destSegment
                End If
            End If

            ' The tag object now holds the destination path, if there was a rename, so the set
            ' addresses the tag under its current name.
            Dim newTags = GetTagValues(New List(Of ZalreZo.CalraRen.Messages.Tags) From {tag})

            Dim setResult() As String
            ' The routing here is the same as in the batch methods: the local engine only when
            ' both networknode and ldc are blank.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                setResult = FENREVELTags.SecureSetTagProperties(session.Username, session.CryptPassword, newTags, True, False, "")
            Else
                setResult = RESTServiceModule.GetLDCData("SecureSetTagProperties", {2, "", session.CryptPassword, newTags, True}, networknode, ldc)
            End If

            Dim response = New ZalreZo.CalraRen.Messages.Response With {
                .status = "OK",
                .messages = New List(Of String) From {"UPDATE COMPLETE"}
            }

            If setResult Is Nothing Then
                Throw New RESTNetworkException
            End If
            ' Success and failure are mapped the same way as in CreateTags, so a failed set after
            ' a completed rename still returns ERROR.
            If setResult(0) <> "Success" Then
                Dim errMsg As String = setResult(1)
                If errMsg.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                Else
                    response.status = "ERROR"
                    response.messages = New List(Of String) From {errMsg}
                End If
            End If

            Return New ObjectResult(response)
        End Function

        ''' <summary>
        ''' Reads tag configurations through SecureGetTagProperties and maps each row onto a
        ''' Messages.Tags. Three forms: name set (one tag, or "return_defaults" for the default
        ''' template) gives one Tags or 404; GetAllTags gives the tags of group ref as a list;
        ''' UseLists gives the tags named in tags and in groups as a list, with only the columns
        ''' in parameters (column headings) when any are given. With trend only trend points
        ''' are listed.
        ''' </summary>
        Public Shared Function GetTagProperties(un As String, cryptpassword As String, ref As String, name As String, GetAllTags As Boolean, UseLists As Boolean,
                                                tags As List(Of String), groups As List(Of String), parameters As List(Of String),
                                                networknode As String, ldc As String, trend As Boolean) As IActionResult
            ' VB string equality treats Nothing as "", so a Nothing user is also rejected with 401
            ' before any engine call.
            If un = "" Then Return New UnauthorizedResult

            Dim referenceGroups() As String = Nothing
            Dim desiredColumns() As String = Nothing
            Dim tagNames() As String = Nothing
            ' UseLists is checked before GetAllTags, which is checked before name. An empty
            ' parameters list leaves desiredColumns Nothing, the same as passing no parameters. A
            ' Nothing ref becomes "".
            If UseLists Then
                If groups IsNot Nothing Then referenceGroups = groups.ToArray
                If tags IsNot Nothing Then tagNames = tags.ToArray
                If parameters IsNot Nothing AndAlso parameters.Count > 0 Then desiredColumns = parameters.ToArray
            ElseIf GetAllTags Then
                referenceGroups = {If(ref, "")}
            Else
                tagNames = {name}
            End If

            Dim ret() As Object
            ' The routing is the same as for writes, but the remote argument array also carries
            ' the groups, columns and names.
            If String.IsNullOrWhiteSpace(networknode) And String.IsNullOrWhiteSpace(ldc) Then
                ret = TryCast(FENREVELTags.SecureGetTagProperties(un, cryptpassword, referenceGroups, desiredColumns, tagNames, True, False, False), Object())
            Else
                ret = RESTServiceModule.GetLDCData("SecureGetTagProperties", {1, "", cryptpassword, referenceGroups, desiredColumns, tagNames, True}, networknode, ldc)
            End If

            ' The reply is {"Success", column headings, row, row...} or {"Error", message}.
            If ret Is Nothing OrElse ret.Length < 1 Then Throw New RESTNetworkException
            ' An error reply is mapped as follows: security text gives 401, either casing of "does
            ' not exist" gives 404, and anything else is thrown with the engine message.
            If CStr(ret(0)) <> "Success" Then
                Dim errmsg As String = If(ret.Length > 1, CStr(ret(1)), "")
                If errmsg.Contains("Invalid Security Access") Then
                    Return New UnauthorizedResult
                ElseIf errmsg.Contains("Does Not Exist") OrElse errmsg.Contains("does not exist") Then
                    Return New NotFoundResult
                Else
                    Throw New Exception(errmsg)
                End If
            End If

            ' A reply holding only "Success" has no headings, which yields an empty list.
            Dim foundTags As New List(Of ZalreZo.CalraRen.Messages.Tags)
            If ret.Length > 1 Then
                Dim headings() As Object = CType(ret(1), Object())
                ' Heading to column index; a heading named twice keeps its first column.
                Dim namesAndIndexes As New Dictionary(Of String, Object)
                ' Blank or Nothing headings are left out, so their columns are never read from the
                ' rows.
                For ii As Integer = 0 To headings.Length - 1
                    Dim heading As String = If(headings(ii) Is Nothing, "", headings(ii).ToString)
                    If heading <> "" AndAlso Not namesAndIndexes.ContainsKey(heading) Then namesAndIndexes.Add(heading, ii)
                Next
                ' Heading back to REST name, the first REST name of a heading kept.
                Dim csvToREST As New Dictionary(Of String, String)
                ' RESTNames_To_CSVNames maps REST names to headings, and this loop inverts it.
                ' When two REST names share a heading, the first one enumerated is used.
                For Each restName As KeyValuePair(Of String, Object) In RESTNames_To_CSVNames
                    If Not csvToREST.ContainsKey(CStr(restName.Value)) Then csvToREST.Add(CStr(restName.Value), restName.Key)
                Next
                Dim oBIXHeadings As New HashSet(Of String) From {"Value - oBIX Href", "Value - oBIX Field", "Value - oBIX Value Child", "Value - oBIX Write Method", "Value - oBIX Write Operation", "Value - oBIX Override Duration"}

                ' Rows start at index 2, after the status and the headings; elements that are not
                ' arrays are skipped.
                For r As Integer = 2 To ret.Length - 1
                    Dim rowValues() As Object = TryCast(ret(r), Object())
                    If rowValues Is Nothing Then Continue For
                    Dim d As New ZalreZo.CalraRen.Messages.Tags
                    For Each column As KeyValuePair(Of String, Object) In namesAndIndexes
                        Dim index As Integer = CInt(column.Value)
                        ' A short row or a Nothing cell leaves that property out of the Tags,
                        ' rather than storing a null.
                        If index >= rowValues.Length OrElse rowValues(index) Is Nothing Then Continue For
                        If column.Key = "Tag" Then
                            ' The template is reported with an empty name, like the tag reads do.
                            d.TagName = If(CStr(rowValues(index)) = "return_defaults", "", CStr(rowValues(index)))
                        ElseIf Not oBIXHeadings.Contains(column.Key) Then
                            Dim restName As String = Nothing
                            ' A heading with no REST mapping is kept under its heading text.
                            If Not csvToREST.TryGetValue(column.Key, restName) Then restName = column.Key
                            d.Properties(restName) = Newtonsoft.Json.Linq.JToken.FromObject(rowValues(index))
                        End If
                    Next
                    ' The oBIX headings were skipped above so that they land only in their typed
                    ' properties.
                    ReadoBIXFields(d, namesAndIndexes, rowValues)

                    ' The trend filter applies only when the trend-point column exists; without
                    ' it, every row is kept. Boolean.TryParse accepts "True" in any casing, and a
                    ' Nothing, unparsable or false value drops the row.
                    If trend AndAlso namesAndIndexes.ContainsKey("Value - Is Trend Point") Then
                        Dim trendValue As Object = rowValues(CInt(namesAndIndexes("Value - Is Trend Point")))
                        Dim isTrendPoint As Boolean
                        If trendValue Is Nothing OrElse Not Boolean.TryParse(trendValue.ToString, isTrendPoint) OrElse Not isTrendPoint Then Continue For
                    End If
                    foundTags.Add(d)
                Next
            End If

            ' Both list forms return the list with status OK even when it is empty, never 404.
            If GetAllTags OrElse UseLists Then Return New ObjectResult(foundTags)
            ' The defaults row has had its name set to "", so it is taken as the first row. An
            ' empty result is treated as a transport failure.
            If name = "return_defaults" Then
                If foundTags.Count = 0 Then Throw New RESTNetworkException
                Return New ObjectResult(foundTags(0))
            End If
            ' The one tag asked for, matched by its exact full path; no match gives 404.
            For Each found In foundTags
                If String.Equals(found.TagName, name, StringComparison.Ordinal) Then Return New ObjectResult(found)
            Next
            Return New NotFoundResult
        End Function

    End Class
End Namespace
