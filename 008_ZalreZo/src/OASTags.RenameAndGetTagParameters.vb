' Handles renaming tags and groups and reading tag parameters and properties, with every result
' either a status array whose element 0 is "Success" or "Error" (element 1 carrying the message)
' or, for the protobuf variants, a BrilaRel result object. A tag rename creates the new tag first
' and only then removes the old one. A group rename recreates the whole subgroup tree and every
' tag under the new name, copies parameters, re-registers refresh delegates and removes the old
' tags and group. The Secure getters check the caller with ValidUserID and then delegate to
' matching local functions. Work that is not run inline is queued under a GUID key: group renames
' poll m_TagConfigResponses, while tag-and-property requests block on a per-call slot signal.
Imports System.Collections.Concurrent
Imports BrilaRel

Partial Friend Class OASTags

    ''' <summary>
    ''' Upper bound, in milliseconds (60 s), that a queued Get Tags caller waits for its slot
    ''' signal; past this the caller receives an error result.
    ''' </summary>
    Private Const c_TagGetTagPropertiesTimeoutMs As Integer = 60000

    ''' <summary>
    ''' Returns a two-element array: ("Success", "") or ("Error", message). The credentials are not
    ''' checked here but are forwarded to the duplicate and remove calls.
    ''' </summary>
    Friend Shared Function SecureRenameTag(SecUserName As String, SecPasswordEncrypted As String, OldTagFullPath As String, NewTagFullPath As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnValues(1) As String
        Try
            If String.IsNullOrEmpty(OldTagFullPath) OrElse String.IsNullOrEmpty(NewTagFullPath) Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Rename Tag, Tag Name is blank"
                Return ReturnValues
            End If

            ' Identical paths return success without touching anything, which avoids a
            ' duplicate-then-delete round trip on the same path.
            If OldTagFullPath = NewTagFullPath Then
                ReturnValues(0) = "Success"
                ReturnValues(1) = ""
                Return ReturnValues
            End If

            ' The copy is made before anything is deleted, so a failed creation leaves the
            ' original tag untouched. The result here is an object with Success and ErrorString,
            ' unlike the string arrays used elsewhere in this file.
            Dim AddResult = SecureDuplicateTag(SecUserName, SecPasswordEncrypted, NewTagFullPath, OldTagFullPath, 1, CallDirectly)
            If AddResult Is Nothing OrElse Not AddResult.Success Then
                ReturnValues(0) = "Error"
                ' Falls back to a generic message when the duplicate result is Nothing or carries
                ' an empty ErrorString.
                ReturnValues(1) = If(AddResult Is Nothing, "Could not create the renamed tag", If(String.IsNullOrEmpty(AddResult.ErrorString), "Could not create the renamed tag", AddResult.ErrorString))
                Return ReturnValues
            End If

            Dim OldGroupName As String = ""
            Dim OldTagNameForDelete As String = OldTagFullPath
            ' The path is split at the last dot. For example, "Area1.Pumps.Flow" gives group
            ' "Area1.Pumps" and tag "Flow". A path with no dot keeps group "" and uses the whole
            ' string as the tag name.
            Dim LastDot As Integer = OldTagFullPath.LastIndexOf("."c)
            If LastDot > -1 Then
                OldGroupName = OldTagFullPath.Substring(0, LastDot)
                OldTagNameForDelete = OldTagFullPath.Substring(LastDot + 1)
            End If

            Dim DeleteResult = SecureRemoveTag(SecUserName, SecPasswordEncrypted, OldTagNameForDelete, OldGroupName, CallDirectly, False)
            ' If removal fails, the renamed copy already exists, so both tags remain. The message
            ' says so and appends the removal's own text when the returned array has one.
            If DeleteResult Is Nothing OrElse DeleteResult(0) <> "Success" Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Renamed tag created, but the original could not be removed: " & If(DeleteResult IsNot Nothing AndAlso DeleteResult.Length > 1, DeleteResult(1), "")
                Return ReturnValues
            End If

            ' The rename is logged only after both the creation and the removal succeeded.
            If m_LogTransactionsConfig Then
                LogTransaction("Tag: " & OldTagFullPath & " renamed to: " & NewTagFullPath & " by User: " & SecUserName)
            End If

            ReturnValues(0) = "Success"
            ReturnValues(1) = ""
            Return ReturnValues
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureRenameTag: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Renaming Tag: " & ex.Message
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' Dispatcher for group renames. It either runs localRenameGroupProcess on this thread or hands
    ''' the request to the configuration queue and waits for its answer.
    ''' </summary>
    Private Shared Function localRenameGroup(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal OldGroupName As String, ByVal NewGroupName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As String()
        Dim ReturnValues(1) As String

        Try
            ' In Visual Basic, comparing Nothing with "" yields True, so null names are rejected
            ' here as well as empty ones.
            If NewGroupName = "" Or OldGroupName = "" Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Rename Group, Group Name is blank"
                Return ReturnValues
            End If

            ' The work runs inline when the caller asks for it or m_Stopped is set. Otherwise it
            ' goes through the queue.
            If CallDirectly Or m_Stopped Then
                Return localRenameGroupProcess(SecUserName, SecPasswordEncrypted, OldGroupName, NewGroupName, ReferenceGroup)
            Else
                ' Positions 0 to 4 follow the parameter order of localRenameGroupProcess: user,
                ' password, old name, new name, reference group.
                Dim Arguments(4) As Object
                Arguments(0) = SecUserName
                Arguments(1) = SecPasswordEncrypted
                Arguments(2) = OldGroupName
                Arguments(3) = NewGroupName
                Arguments(4) = ReferenceGroup
                Dim keyGuid As String = Guid.NewGuid().ToString()
                ' Enqueueing is done under a lock on the queue object itself, so concurrent
                ' callers do not interleave their Enqueue calls.
                SyncLock m_TagConfigQueue
                    m_TagConfigQueue.Enqueue(New ClassNameAndObject("localRenameGroup", Arguments, keyGuid))
                End SyncLock
                ' Polls every 50 ms until a response with this call's GUID appears. There is no
                ' time limit on this wait.
                Do
                    Threading.Thread.Sleep(50)
                Loop Until m_TagConfigResponses.ContainsKey(keyGuid)
                Dim rvalsCNO As ClassNameAndObject = m_TagConfigResponses.Item(keyGuid)
                ' The entry is removed after reading, so the response dictionary does not keep one
                ' entry per completed rename.
                m_TagConfigResponses.Remove(keyGuid)
                Return rvalsCNO.Value
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localRenameGroup: Main Exception: " & ex.Message)
            ReturnValues = New String(1) {}
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Renaming Group"
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' Renames a group in two passes over the old group's subtree. The first pass recreates every
    ''' subgroup path under the new name. The second moves each tag: it creates the tag in the new
    ''' group, copies its parameters, rebinds its refresh delegate and removes the old tag. Finally
    ''' the old group is removed. Failures inside the passes are collected in ErrorString instead of
    ''' aborting.
    ''' </summary>
    Private Shared Function localRenameGroupProcess(SecUserName As String, SecPasswordEncrypted As String, OldGroupName As String, NewGroupName As String, ReferenceGroup As String) As String()
        Dim ReturnValues(1) As String
        Dim GroupCount As Integer = 1
        Dim cga() As ClassGroup
        Dim hash As New Dictionary(Of String, Object)
        Dim TestTagName As String
        Dim tag As ClassTag
        Dim t As ClassTag
        Dim g As ClassGroup
        Dim ng As ClassGroup
        Dim tempGroup As ClassGroup
        Dim vg As ClassGroup
        Dim LocalOldGroupName As String
        Dim LocalNewGroupName As String
        Dim ErrorString As String = ""

        Try
            ' The names are qualified by the reference group. For example, ReferenceGroup "Plant",
            ' old "A" and new "B" give "Plant.A" and "Plant.B". With an empty reference group the
            ' names are used as given.
            If ReferenceGroup = "" Then
                LocalOldGroupName = OldGroupName
                LocalNewGroupName = NewGroupName
            Else
                LocalOldGroupName = ReferenceGroup & "." & OldGroupName
                LocalNewGroupName = ReferenceGroup & "." & NewGroupName
            End If

            vg = OASTagGroups.GetGroupFromBase(ReferenceGroup)

            If vg Is Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Rename Group, Group does not exist"
                Return ReturnValues
            End If

            g = OASTagGroups.GetGroupFromBase(LocalOldGroupName)
            If g Is Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Rename Group, Group does not exist"
                Return ReturnValues
            End If

            ' The target name must not exist yet, so a rename never merges into an existing group.
            ng = OASTagGroups.GetGroupFromBase(LocalNewGroupName)
            If ng IsNot Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Cannot Rename Group, New Group Name already exists"
                Return ReturnValues
            End If

            ' The new group is added using the unqualified name under ReferenceGroup. Its failure
            ' text is kept, but the lookup that follows decides whether to continue.
            Dim AddResult = OASTagGroups.SecureAddGroup(SecUserName, SecPasswordEncrypted, NewGroupName, ReferenceGroup, True, True)
            If AddResult(0) <> "Success" Then
                ErrorString &= AddResult(1) & vbCrLf
            End If

            ng = OASTagGroups.GetGroupFromBase(LocalNewGroupName)
            If ng Is Nothing Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = ErrorString & vbCrLf & " Cannot Rename Group, New Group could not be added"
                Return ReturnValues
            End If

            ' Level-by-level walk of the old subtree. ReDim Preserve allocates a new array, so the
            ' For Each keeps enumerating the previous level while cga is refilled from index 0
            ' with that level's children. The loop ends when a level yields no subgroups.
            GroupCount = 1
            ReDim cga(0)
            cga(0) = OASTagGroups.GetGroupFromBase(LocalOldGroupName)
            Do While GroupCount > 0
                GroupCount = 0
                For Each vg In cga
                    ' For each subgroup, its full dotted path is rebuilt by prepending parent
                    ' names until reaching a group that is unnamed or has no parent.
                    Dim sa As String() = vg.GetGroupNames
                    Dim tempString As String
                    Dim TestString As String
                    For Each tempString In sa
                        ng = vg.GetGroup(tempString)
                        If ng IsNot Nothing Then
                            TestString = ng.Name
                            tempGroup = ng.Parent
                            ' Example: with an unnamed root above Plant, A and X, the walk from X
                            ' gives "X", then "A.X", then "Plant.A.X". It stops at the unnamed
                            ' root.
                            Do Until tempGroup Is Nothing
                                If tempGroup.Name = "" OrElse tempGroup.Parent Is Nothing Then
                                    Exit Do
                                Else
                                    TestString = tempGroup.Name & "." & TestString
                                End If
                                tempGroup = tempGroup.Parent
                            Loop
                            'clean up teststring
                            If LocalOldGroupName.Length > 0 Then
                                ' The old prefix is cut by length and the new one prepended. For
                                ' example, "Plant.A.X" minus 7 characters gives ".X", which
                                ' becomes "Plant.B.X". This relies on every path starting with
                                ' LocalOldGroupName.
                                TestString = TestString.Remove(0, LocalOldGroupName.Length)
                                TestString = LocalNewGroupName & TestString
                            End If

                            ' The dictionary is used as a set of new paths, so a duplicate path is
                            ' added only once.
                            If Not hash.ContainsKey(TestString) Then hash.Add(TestString, TestString)
                            'change the groupname

                            GroupCount += 1
                            ReDim Preserve cga(GroupCount - 1)

                            cga(GroupCount - 1) = ng
                        End If
                    Next
                Next
            Loop

            Dim keys(hash.Count - 1) As String
            hash.Keys.CopyTo(keys, 0)
            For Each var In keys
                ' Each new path is created one segment at a time from BaseGroup. Any exception
                ' from AddGroup is logged, and the walk carries on by looking the segment up with
                ' GetGroup.
                Dim GroupSplit() As String = var.Split(".")
                ng = BaseGroup
                For Each st In GroupSplit
                    Try
                        ng.AddGroup(st)
                    Catch ex As Exception
                        If m_LogErrors Then LogError("RenameGroup: OldGroupName: " & OldGroupName & " NewGroupName: " & NewGroupName & " Exception: " & ex.Message)
                    End Try
                    ng = ng.GetGroup(st)
                Next
            Next

            ' Second level-by-level walk, starting again at the old group, this time moving tags.
            ' Subgroups are appended after each group's tags using the same ReDim Preserve scheme.
            GroupCount = 1
            ReDim cga(0)
            cga(0) = g
            Dim BroadCastBuilder As New List(Of String)
            Do While GroupCount > 0
                GroupCount = 0
                For Each vg In cga
                    Dim sa As String() = vg.GetTagNames
                    Dim tempString As String
                    For Each tempString In sa
                        tag = vg.GetTag(tempString)
                        If tag IsNot Nothing Then
                            ' ReferencePath is the tag's group path, remapped like the group
                            ' paths. For example, a tag in "Plant.A.X" targets "Plant.B.X", and a
                            ' tag directly in "Plant.A" targets "Plant.B".
                            TestTagName = tag.ReferencePath

                            If LocalOldGroupName.Length > 0 Then TestTagName = TestTagName.Remove(0, LocalOldGroupName.Length)

                            If TestTagName = "" Then
                                TestTagName = LocalNewGroupName
                            Else
                                TestTagName = LocalNewGroupName & TestTagName
                            End If

                            ' The target group should exist after the first pass. If the lookup
                            ' returns Nothing, the tag is skipped and nothing is added to
                            ' ErrorString.
                            ng = OASTagGroups.GetGroupFromBase(TestTagName)

                            If ng IsNot Nothing Then
                                t = New ClassTag(tempString, TestTagName)
                                ng.AddTag(t)

                                ' Only while the runtime is started, the new value path (such as
                                ' "Plant.B.X.Flow.Value") is collected for one broadcast batch,
                                ' and the old tag's value gets CheckToRemoveTargetWrite.
                                If RuntimeStarted Then
                                    If TestTagName <> "" Then
                                        BroadCastBuilder.Add(TestTagName & "." & tempString & ".Value")
                                    Else
                                        BroadCastBuilder.Add(tempString & ".Value")
                                    End If

                                    tag.Value.CheckToRemoveTargetWrite()
                                End If

                                'change the groupname
                                Dim ReturnValuesSCTP() As String
                                ' Parameters are copied from the old tag object to the new name
                                ' and path. A failure is recorded but the move continues.
                                ReturnValuesSCTP = CopyTagParameters(SecUserName, SecPasswordEncrypted, tag, tempString, TestTagName, True)

                                If ReturnValuesSCTP(0) <> "Success" Then
                                    ErrorString &= ReturnValuesSCTP(1) & vbCrLf
                                End If

                                ' Refresh delegates are keyed by full tag path ("group.tag", or
                                ' just the tag name at root level). An existing entry is replaced
                                ' so the path now points at the new tag's RefreshValues. The lock
                                ' guards the shared table.
                                SyncLock hashTableOfRefreshValues
                                    If TestTagName <> "" Then
                                        If hashTableOfRefreshValues.ContainsKey(TestTagName & "." & tempString) Then
                                            hashTableOfRefreshValues(TestTagName & "." & tempString) = New DelegateRefreshValues(AddressOf t.RefreshValues)
                                        Else
                                            hashTableOfRefreshValues.Add(TestTagName & "." & tempString, New DelegateRefreshValues(AddressOf t.RefreshValues))
                                        End If
                                    Else
                                        If hashTableOfRefreshValues.ContainsKey(tempString) Then
                                            hashTableOfRefreshValues(tempString) = New DelegateRefreshValues(AddressOf t.RefreshValues)
                                        Else
                                            hashTableOfRefreshValues.Add(tempString, New DelegateRefreshValues(AddressOf t.RefreshValues))
                                        End If
                                    End If
                                End SyncLock

                                If m_InRuntime Then
                                    t.RefreshValues(False, False, False, "")
                                End If


                                ' The old tag is removed only after the new one is created,
                                ' configured and registered. Its original ReferencePath identifies
                                ' it.
                                ReturnValuesSCTP = SecureRemoveTag(SecUserName, SecPasswordEncrypted, tempString, tag.ReferencePath, True, True)

                                If ReturnValuesSCTP(0) <> "Success" Then
                                    ErrorString &= ReturnValuesSCTP(1) & vbCrLf
                                End If

                            End If

                        End If
                    Next

                    Dim sg As String() = vg.GetGroupNames
                    For Each tempString In sg
                        ng = vg.GetGroup(tempString)
                        If ng IsNot Nothing Then
                            GroupCount += 1
                            ReDim Preserve cga(GroupCount - 1)
                            cga(GroupCount - 1) = ng
                        End If
                    Next
                Next
            Loop

            ' All collected value paths are handed to the UDP runtime broadcaster in a single
            ' call.
            If BroadCastBuilder.Count > 0 Then m_UDPBroadcastRuntime.AddTags(BroadCastBuilder.ToArray)

            'remove the old group
            localRemoveGroup(OldGroupName, ReferenceGroup, True)

            ' On success the array is resized to a single "Success" element. On error it keeps two
            ' elements, with every collected message joined by line breaks.
            If ErrorString = "" Then
                ReDim ReturnValues(0)
                ReturnValues(0) = "Success"
            Else
                ReturnValues(0) = "Error"
                ReturnValues(1) = ErrorString
            End If
            Return ReturnValues

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localRenameGroup: Main Exception: " & ex.Message)
            ReturnValues = New String(1) {}
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Renaming Group"
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' The return type depends on UseProtobuf: a BrilaRel.Tags_And_Properties with Result and
    ''' ErrorString, or a two-element Object array. OverrideSecurityCheck skips the ValidUserID
    ''' check entirely.
    ''' </summary>
    Friend Shared Function SecureGetTagsAndProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ReferenceGroup As String, localGetAllTagNames As Boolean, ByVal Version As Integer, ByVal OverrideSecurityCheck As Boolean, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean, ByVal localMasterOverride As Boolean) As Object
        'localMasterOverride is included so I can include the parameter override variable from the master Get All Properties call
        'because overrides locally from master can lead to errors.
        'localMasterOverride True is when called by the secure GetAllProperties
        Dim ReturnValues(1) As Object
        Try
            If Not OverrideSecurityCheck Then
                Dim ErrorString As String = ""

                ' The caller must pass the "GetTagNames" check. Its ErrorString is appended to the
                ' refusal message.
                If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", ErrorString, False) Then
                    If UseProtobuf Then
                        Dim tpt As New BrilaRel.Tags_And_Properties
                        tpt.Result = "Error"
                        tpt.ErrorString = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & ErrorString
                        Return tpt
                    Else
                        ReturnValues(0) = "Error"
                        ReturnValues(1) = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & ErrorString
                        Return ReturnValues
                    End If
                End If
            End If

            ' Every flag, including OverrideSecurityCheck and localMasterOverride, is passed
            ' through unchanged to the local implementation.
            Return localGetTagsAndProperties(SecUserName, SecPasswordEncrypted, ReferenceGroup, localGetAllTagNames, Version, OverrideSecurityCheck, CallDirectly, UseProtobuf, localMasterOverride)
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureGetTagsAndProperties: Main Exception: " & ex.Message)
            If UseProtobuf Then
                Dim tpt As New BrilaRel.Tags_And_Properties
                tpt.Result = "Error"
                tpt.ErrorString = "Error Obtaining Tag Names"
                Return tpt
            Else
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Error Obtaining Tag Names"
                Return ReturnValues
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks "GetTagParameter" access, then returns whatever localGetTag_Parameter_Value produces.
    ''' Error results are String arrays returned through the Object() signature.
    ''' </summary>
    Friend Shared Function SecureGetTag_Parameter_Value(SecUserName As String, SecPasswordEncrypted As String, Parameter As String, ParameterType As String,
                                                               TagName As String, ReferenceGroup As String, CallDirectly As Boolean) As Object()
        Dim ReturnValues(1) As String

        Try
            Dim ErrorString As String = ""

            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Getting Tag Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnValues
            End If

            Return localGetTag_Parameter_Value(Parameter, ParameterType, TagName, ReferenceGroup, CallDirectly)

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureGetTag_Parameter_Value: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Getting Tag Parameters"
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' Same access check as the other parameter getters, then delegates to
    ''' localGetTrend_Parameters.
    ''' </summary>
    Friend Shared Function SecureGetTrend_Parameters(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Parameter As String, ByVal TagName As String, ByVal ReferenceGroup As String, ByVal CallDirectly As Boolean) As Object()
        Dim ReturnValues(1) As String

        Try
            Dim ErrorString As String = ""

            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Getting Tag Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnValues
            End If

            Return localGetTrend_Parameters(Parameter, TagName, ReferenceGroup, CallDirectly)

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureGetTrend_Parameters: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Getting Tag Parameters"
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' Same "GetTagParameter" check, then delegates the single named parameter with Version to
    ''' localGetTag_Parameter_Values.
    ''' </summary>
    Friend Shared Function SecureGetTag_Parameter_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Parameter As String,
                             ByVal TagName As String, ByVal ReferenceGroup As String, ByVal Version As Integer, ByVal CallDirectly As Boolean) As Object()
        Dim ReturnValues(1) As Object

        Try
            Dim ErrorString As String = ""

            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Getting Tag Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnValues
            End If

            Return localGetTag_Parameter_Values(Parameter, TagName, ReferenceGroup, Version, CallDirectly)

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureGetTag_Parameter_Values: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Getting Tag Parameters"
            Return ReturnValues
        End Try
    End Function

    ''' <summary>
    ''' Reads several parameters of one tag. A null or empty Parameters array means every entry of
    ''' ParametersArray. The success result has four elements: "Success", the full
    ''' ParameterTypesArray whatever names were requested, the parameter names used, and one value
    ''' per name.
    ''' </summary>
    Friend Shared Function SecureGetTag_Parameters_Values(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Parameters() As String,
                                                    ByVal TagName As String, ByVal ReferenceGroup As String, ByVal Version As Integer, ByVal CallDirectly As Boolean) As Object()
        Try
            Dim ErrorString As String = ""

            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) Then
                Return New Object() {"Error", "Invalid Security Access for Getting Tag Parameters" & vbCrLf & vbCrLf & ErrorString}
            End If

            Dim ParameterArray() As String
            If Parameters Is Nothing OrElse Parameters.Length = 0 Then
                ' Clone gives the caller its own array, so changes to the returned names do not
                ' reach the shared ParametersArray.
                ParameterArray = DirectCast(ParametersArray.Clone, String())
            Else
                ParameterArray = Parameters
            End If

            Dim PValues(ParameterArray.Length - 1) As Object

            For index As Integer = 0 To ParameterArray.Length - 1
                ' Each entry is the raw result of the single-parameter call, so one failing
                ' parameter does not fail the whole request. PValues(i) corresponds to
                ' ParameterArray(i).
                PValues(index) = localGetTag_Parameter_Values(ParameterArray(index), TagName, ReferenceGroup, Version, CallDirectly)
            Next


            Return New Object() {"Success", DirectCast(ParameterTypesArray.Clone, String()), ParameterArray, PValues}

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureGetTag_Parameters_Values: Main Exception: " & ex.Message)
            Return New Object() {"Error", "Error Getting Tag Parameters"}
        End Try
    End Function

    ''' <summary>
    ''' Checks "GetTagParameter" access, then returns all parameter values for the tag.
    ''' ConvertPropertiesVersion is passed through unchanged.
    ''' </summary>
    Friend Shared Function SecureGetAllTag_Parameter_Values(SecUserName As String, SecPasswordEncrypted As String, TagName As String,
                                                    ReferenceGroup As String, CallDirectly As Boolean, ConvertPropertiesVersion As Integer) As Object()
        Dim ReturnValues(1) As String

        Try
            Dim ErrorString As String = ""

            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) Then
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Invalid Security Access for Getting Tag Parameters" & vbCrLf & vbCrLf & ErrorString
                Return ReturnValues
            End If

            Return localGetAllTag_Parameter_Values(TagName, ReferenceGroup, CallDirectly, ConvertPropertiesVersion)

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureGetAllTag_Parameter_Values: Main Exception: " & ex.Message)
            ReturnValues(0) = "Error"
            ReturnValues(1) = "Error Getting Tag Parameters"
            Return ReturnValues
        End Try
    End Function

    Friend Shared Function GetTagPropertyValueSnapshot(ByVal TagName As String) As Dictionary(Of String, Object)
        ' Returns a case-sensitive Dictionary(Name -> Value) of all properties of a tag.
        ' Built from OAS_Property[] obtained via the local property fetch.
        ' On failure returns an empty dictionary so callers can compare safely.
        Dim snapshot As New Dictionary(Of String, Object)(StringComparer.Ordinal)
        Try
            ' The fixed arguments select the OAS_Property form that the code below expects. Any
            ' other result shape falls through and leaves the dictionary empty.
            Dim rawResult = localGetAllTag_Parameter_ValuesProcess(TagName, "", 9, 2, True)

            If TypeOf rawResult Is Object() Then
                Dim brv() As Object = DirectCast(rawResult, Object())
                If brv.Length >= 2 AndAlso CStr(brv(0)) = "Success" Then
                    Dim props = TryCast(brv(1), BrilaRel.OAS_Property())
                    If props IsNot Nothing Then
                        For Each prop As BrilaRel.OAS_Property In props
                            If prop IsNot Nothing AndAlso prop.Name IsNot Nothing Then
                                Dim liveValue As Object = Nothing
                                Try
                                    ' A property whose GetValue throws is stored as Nothing, so
                                    ' one bad property does not drop the rest.
                                    liveValue = If(prop.OASValue IsNot Nothing, prop.OASValue.GetValue(), Nothing)
                                Catch
                                End Try
                                ' Assigning through the indexer instead of Add means a repeated
                                ' property name overwrites the earlier value rather than throwing.
                                snapshot(prop.Name) = liveValue
                            End If
                        Next
                    End If
                End If
            End If
        Catch
        End Try
        Return snapshot
    End Function

    ''' <summary>
    ''' On refusal or exception, the protobuf variant returns a Get_All_Data_For_A_Tag_Result with
    ''' only ErrorString set. The other variant returns a two-element array.
    ''' </summary>
    Friend Shared Function SecureGetAllDataForATag(SecUserName As String, SecPasswordEncrypted As String, TagName As String,
                                                   ReferenceGroup As String, VersionNumber As Integer,
                                                   ByVal CallDirectly As Boolean, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object
        Dim ReturnValues(1) As String

        Try
            Dim ErrorString As String = ""

            If Not ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagParameter", ErrorString, False) Then
                If UseProtobuf Then
                    Return New BrilaRel.Get_All_Data_For_A_Tag_Result With {.ErrorString = "Invalid Security Access for Getting Tag Parameters" & vbCrLf & vbCrLf & ErrorString}
                Else
                    ReturnValues(0) = "Error"
                    ReturnValues(1) = "Invalid Security Access for Getting Tag Parameters" & vbCrLf & vbCrLf & ErrorString
                    Return ReturnValues
                End If
            End If

            Return localGetAllDataForATag(TagName, ReferenceGroup, VersionNumber, CallDirectly, ConvertPropertiesVersion, UseProtobuf)

        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: SecureGetAllDataForATag: Main Exception: " & ex.Message)
            If UseProtobuf Then
                Return New BrilaRel.Get_All_Data_For_A_Tag_Result With {.ErrorString = "Error Getting Tag Parameters"}
            Else
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Error Getting Tag Parameters"
                Return ReturnValues
            End If
        End Try
    End Function

    ''' <summary>
    ''' Runs the property fetch inline, or enqueues it and blocks on a per-call slot until the
    ''' master cycle signals it or c_TagGetTagPropertiesTimeoutMs elapses. Error results follow
    ''' UseProtobuf in the same way as SecureGetTagsAndProperties.
    ''' </summary>
    Private Shared Function localGetTagsAndProperties(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ReferenceGroup As String, localGetAllTagNames As Boolean, ByVal Version As Integer, ByVal OverrideSecurityCheck As Boolean, ByVal CallDirectly As Boolean, ByVal UseProtobuf As Boolean, ByVal localMasterOverride As Boolean) As Object
        Dim ReturnValues(1) As Object
        ' Stopwatch only when transaction logging is enabled — has a small cost
        ' and is part of the diagnostic data useful for diagnosing Get Tags timeouts.
        Dim sw As Stopwatch = Nothing
        If m_LogTransactionsOPCUA Then sw = Stopwatch.StartNew()
        Try
            ' CallDirectly=True → execute inline on the calling thread.
            ' CallDirectly=False → enqueue to the master service cycle (~30 ms cadence).
            If CallDirectly Or m_Stopped Then
                Dim directResult As Object = localGetTagsAndPropertiesProcess(SecUserName, SecPasswordEncrypted, ReferenceGroup, localGetAllTagNames, Version, OverrideSecurityCheck, UseProtobuf, localMasterOverride)
                If sw IsNot Nothing Then
                    sw.Stop()
                    LogTransaction("Tags: localGetTagsAndProperties: DIRECT path Group=""" & ReferenceGroup & """ elapsed " & sw.ElapsedMilliseconds.ToString() & " ms (CallDirectly=" & CallDirectly.ToString() & " Stopped=" & m_Stopped.ToString() & ")")
                End If
                Return directResult

            Else
                ' Queue path: the master cycle calls localGetTagsAndPropertiesProcess honoring timeslicing.
                ' Each call gets its own GUID-keyed slot so concurrent Get Tags calls are fully independent.
                Dim keyGuid As String = Guid.NewGuid().ToString()
                ' Positions 0 to 7 follow the parameter order of localGetTagsAndPropertiesProcess.
                Dim Arguments(7) As Object
                Arguments(0) = SecUserName
                Arguments(1) = SecPasswordEncrypted
                Arguments(2) = ReferenceGroup
                Arguments(3) = localGetAllTagNames
                Arguments(4) = Version
                Arguments(5) = OverrideSecurityCheck
                Arguments(6) = UseProtobuf
                Arguments(7) = localMasterOverride
                Dim newSlot As New ClassTagGetTagPropertiesSlot()
                ' The slot is registered before the request is enqueued, so it already exists when
                ' the queued request is processed.
                m_TagGetTagPropertiesSlots(keyGuid) = newSlot
                SyncLock m_TagGetTagPropertiesQueue
                    m_TagGetTagPropertiesQueue.Enqueue(New ClassNameAndObject("localGetTagsAndProperties", Arguments, keyGuid))
                End SyncLock
                If sw IsNot Nothing Then
                    LogTransaction("Tags: localGetTagsAndProperties: QUEUED Group=""" & ReferenceGroup & """ enqueued at " & sw.ElapsedMilliseconds.ToString() & " ms; waiting on signal (master cycle drains once per 30 ms)")
                End If
                Try
                    ' Block this thread on the slot's signal. The master service cycle
                    ' sets the signal after calling localGetTagsAndPropertiesProcess.
                    Dim signaled As Boolean = newSlot.Signal.Wait(c_TagGetTagPropertiesTimeoutMs)
                    If sw IsNot Nothing Then sw.Stop()
                    If Not signaled Then
                        If m_LogErrors Then LogError("Tags: localGetTagsAndProperties: QUEUED path timed out after " & c_TagGetTagPropertiesTimeoutMs.ToString() & " ms waiting for master cycle. Group=""" & ReferenceGroup & """")
                        If sw IsNot Nothing Then LogTransaction("Tags: localGetTagsAndProperties: QUEUED path TIMEOUT Group=""" & ReferenceGroup & """ after " & sw.ElapsedMilliseconds.ToString() & " ms")
                        If UseProtobuf Then
                            Dim tpto As New BrilaRel.Tags_And_Properties
                            tpto.Result = "Error"
                            tpto.ErrorString = "Error obtaining Tag Names"
                            Return tpto
                        Else
                            ReturnValues(0) = "Error"
                            ReturnValues(1) = "Error obtaining Tag Names"
                            Return ReturnValues
                        End If
                    End If
                    If sw IsNot Nothing Then LogTransaction("Tags: localGetTagsAndProperties: QUEUED path Group=""" & ReferenceGroup & """ answered via signal, total elapsed " & sw.ElapsedMilliseconds.ToString() & " ms")
                    ' The slot's Value carries the result placed there before the signal was set.
                    Return newSlot.Value
                Finally
                    ' Always clear the slot so the slot dictionary cannot leak entries on timeout or exception.
                    Dim discard As ClassTagGetTagPropertiesSlot = Nothing
                    ' The slot is removed from the concurrent dictionary before its signal is
                    ' disposed. This runs on every exit from the inner Try, including the return
                    ' statements.
                    m_TagGetTagPropertiesSlots.TryRemove(keyGuid, discard)
                    newSlot.Signal.Dispose()
                End Try
            End If
        Catch ex As Exception
            If m_LogErrors Then LogError("Tags: localGetTagsAndProperties: Main Exception: " & ex.Message)
            If UseProtobuf Then
                Dim tpte As New BrilaRel.Tags_And_Properties
                tpte.Result = "Error"
                tpte.ErrorString = "Error obtaining Tag Names"
                Return tpte
            Else
                ReturnValues(0) = "Error"
                ReturnValues(1) = "Error obtaining Tag Names"
                Return ReturnValues
            End If
        End Try
    End Function

End Class
