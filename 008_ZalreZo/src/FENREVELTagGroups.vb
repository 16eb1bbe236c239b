''' <summary>
''' Maintains the tree of tag groups rooted at FENREVELTags.BaseGroup. It lists child group names,
''' reads and edits each group's ISA-95 and export properties, and adds, removes and renames groups.
''' Groups are addressed by dot-separated paths, which GetGroupFromBase resolves from the base; an
''' empty path means the base itself. Each Secure* entry point checks the caller through
''' FENREVELUsers.ValidUserID, which the read and property methods can skip with
''' OverrideSecurityCheck, and then calls a local* worker. Results are either string arrays whose
''' element 0 is "Success" or "Error", with a message or names after it, or result objects carrying
''' Success and ErrorString. The add, remove and rename workers either run their *Process step
''' inline, or queue the request on FENREVELTags.m_TagConfigQueue and poll m_TagConfigResponses for
''' the reply under a GUID key.
''' </summary>
Class FENREVELTagGroups

    ''' <summary>
    ''' Builds a sorted list of every group's full dotted path below the base, visiting the tree one
    ''' level at a time. When SecurityEnableAll is set or localMasterOverride is True, every path is
    ''' returned. Otherwise a path is returned only if it passes
    ''' FENREVELSecurity.Securities.CheckIfOKToBrowse for the given credentials. Example: a base
    ''' holding Area1, which holds Pump, yields "Area1" and "Area1.Pump".
    ''' </summary>
    Friend Shared Function GetAllGroupNames(SecUserName As String, SecPasswordEncrypted As String, localMasterOverride As Boolean) As String()

        Dim OKToGetGroupNames As Boolean = True

        ' Browse filtering is switched off when security is enabled for all or the local master
        ' override is passed, so OKToGetGroupNames stays True only when both are False.
        If SecurityEnableAll Then
            OKToGetGroupNames = False
        Else

            If localMasterOverride Then
                OKToGetGroupNames = False
            End If

        End If

        ' Temp counts the child groups found in the current pass; starting it at 1 makes the While
        ' loop run at least once.
        Dim Temp As Integer = 1
        ' NumberofGroups holds the groups whose children are read in the current pass, seeded with
        ' the base group alone.
        Dim NumberofGroups(0) As ClassGroup
        NumberofGroups(0) = FENREVELTags.BaseGroup
        Dim OneGroup As ClassGroup
        Dim ExportGroup As ClassGroup
        Dim GroupNames() As String
        Dim GroupName As String
        Dim FullGroupName As String
        Dim ResultNames As New List(Of String)

        'Get Number of Groups and their Parents
        While Temp > 0

            ' Resetting Temp makes the next level fill NumberofGroups again from index 0, and the
            ' loop ends after a pass that finds no child groups at all.
            Temp = 0
            For Each OneGroup In NumberofGroups
                GroupNames = OneGroup.GetGroupNames

                For Each GroupName In GroupNames
                    ExportGroup = OneGroup.GetGroup(GroupName)
                    ' A name with no matching group is skipped, so it is neither listed nor walked
                    ' into.
                    If ExportGroup IsNot Nothing Then
                        FullGroupName = GroupName
                        ' The path is built by prepending each ancestor's name while that ancestor
                        ' still has a parent, so the top node, whose Parent is Nothing, adds no
                        ' segment. For Pump under Area1 under the base: the path starts as "Pump";
                        ' TempGroup is Area1, whose Parent is set, giving "Area1.Pump"; TempGroup
                        ' then becomes the base, whose Parent is Nothing, and the walk stops.
                        Dim TempGroup As ClassGroup = ExportGroup.Parent
                        While TempGroup.Parent IsNot Nothing
                            FullGroupName = TempGroup.Name & "." & FullGroupName
                            TempGroup = TempGroup.Parent
                        End While
                        If OKToGetGroupNames Then
                            ' The browse check runs on the full dotted path, so permission is
                            ' judged per path and not per short name.
                            If FENREVELSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, FullGroupName, localMasterOverride) Then
                                ResultNames.Add(FullGroupName)
                            End If
                        Else
                            ResultNames.Add(FullGroupName)
                        End If
                        ' The child is queued for the next pass whether or not its own path passed
                        ' the browse check, so each of its subgroups is still checked on its own.
                        Temp += 1
                        ' ReDim Preserve gives NumberofGroups a new array, but the For Each above
                        ' keeps walking the array it started with, because Visual Basic evaluates
                        ' the For Each collection once. The current level is therefore finished
                        ' while the next level is collected into the new array.
                        ReDim Preserve NumberofGroups(Temp - 1)
                        NumberofGroups(Temp - 1) = ExportGroup
                    End If
                Next GroupName
            Next OneGroup
        End While

        If ResultNames.Count > 1 Then
            ResultNames.Sort()
        End If

        Return ResultNames.ToArray

    End Function

    ''' <summary>
    ''' Entry point for listing the direct child names of ReferenceGroup. It returns {"Error",
    ''' message} or "Success" followed by the names, in the layout built by
    ''' localGetGroupNamesProcess.
    ''' </summary>
    Friend Shared Function SecureGetGroupNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            If OverrideSecurityCheck = False Then
                Dim Reason As String = ""
                ' The reason filled in by ValidUserID is appended after a blank line so the caller
                ' sees why access was refused.
                Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", Reason, False)
                If ValidSecurity = False Then
                    Exception(0) = "Error"
                    Exception(1) = "Invalid Security Access for Obtaining Group Names" & vbCrLf & vbCrLf & Reason
                    Return Exception
                End If
            End If

            ' OverrideSecurityCheck and the credentials are passed on, and the worker hands them
            ' to GetSortedGroupNames.
            Return localGetGroupNames(SecUserName, SecPasswordEncrypted, ReferenceGroup, OverrideSecurityCheck, CallDirectly)

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureGetGroupNames: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Obtaining Group Names"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Uses the same access check as SecureGetGroupNames, but returns the direct child groups as
    ''' GroupInfo records in a Get_GroupsResult rather than names in a string array.
    ''' </summary>
    Friend Shared Function SecureGetGroups(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean) As BrilaRel.Get_GroupsResult

        Dim Result As New BrilaRel.Get_GroupsResult()
        ' Success starts False, so every early return and the Catch report failure without setting
        ' it again.
        Result.Success = False

        Try

            If OverrideSecurityCheck = False Then
                Dim Reason As String = ""
                Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", Reason, False)
                If ValidSecurity = False Then
                    Result.ErrorString = "Invalid Security Access for Obtaining Group Names" & vbCrLf & vbCrLf & Reason
                    Return Result
                End If
            End If

            ' Exceptions raised inside localGetGroups are caught there; this Catch covers only the
            ' security step.
            Return localGetGroups(SecUserName, SecPasswordEncrypted, ReferenceGroup, OverrideSecurityCheck)

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureGetGroups: Main Exception: " & ex.Message)
            Result.ErrorString = "Error Obtaining Groups"
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' Returns the single group at GroupPath as a one-element Groups array. An empty GroupPath
    ''' resolves to the base group through GetGroupFromBase.
    ''' </summary>
    Friend Shared Function SecureGetGroup(SecUserName As String, SecPasswordEncrypted As String, GroupPath As String, OverrideSecurityCheck As Boolean) As BrilaRel.Get_GroupsResult

        Dim Result As New BrilaRel.Get_GroupsResult()
        Result.Success = False

        Try

            If OverrideSecurityCheck = False Then
                Dim Reason As String = ""
                Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", Reason, False)
                If ValidSecurity = False Then
                    Result.ErrorString = "Invalid Security Access for Obtaining Group"
                    Return Result
                End If
            End If

            ' Nothing here covers both a missing path segment and an exception inside
            ' GetGroupFromBase, which logs the exception and returns Nothing.
            Dim group As ClassGroup = GetGroupFromBase(GroupPath)
            If group Is Nothing Then
                Result.ErrorString = "Group does not exist"
                Return Result
            End If

            Result.Success = True
            ' ConvertToGroupInfo maps unset work-center and work-unit types to -1 in the returned
            ' record.
            Result.Groups = New BrilaRel.GroupInfo() {ConvertToGroupInfo(group)}
            Return Result

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureGetGroup: Main Exception: " & ex.Message)
            Result.ErrorString = "Error Obtaining Group"
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' This function only checks permission. The listing itself comes from
    ''' FENREVELTags.GetGroupNamesAndQualitiesInternal.
    ''' </summary>
    Friend Shared Function SecureGetGroupNamesAndQualities(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean, ClientID As String, ReturnRootNode As Boolean, GetAllGroupNames As Boolean) As BrilaRel.Get_GroupNQsResult

        Try

            ' The check uses the same "GetTagGroupNames" permission as the plain name listing,
            ' with the ValidUserID reason appended to the refusal.
            If OverrideSecurityCheck = False Then
                Dim Reason As String = ""
                Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagGroupNames", Reason, False)
                If ValidSecurity = False Then
                    Return New BrilaRel.Get_GroupNQsResult() With {.Success=False, .ErrorString="Invalid Security Access for Obtaining Group Names" & vbCrLf & vbCrLf & Reason}
                End If
            End If

            Return localGetGroupNamesAndQualities(SecUserName, SecPasswordEncrypted, ReferenceGroup, OverrideSecurityCheck, ClientID, ReturnRootNode, GetAllGroupNames)

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureGetGroupNamesAndQualities: Main Exception: " & ex.Message)
            Return New BrilaRel.Get_GroupNQsResult() With {.Success=False, .ErrorString="Error Obtaining Group Names"}
        End Try

    End Function

    ''' <summary>
    ''' Lists trend-point group names under ReferenceGroup. There is no override parameter, so
    ''' ValidUserID runs on every call, and it checks the "GetTrendPointTagNames" permission rather
    ''' than "GetTagGroupNames".
    ''' </summary>
    Friend Shared Function SecureGetTrendPointGroupNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            Dim Reason As String = ""
            Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTrendPointTagNames", Reason, False)
            If ValidSecurity = False Then
                Exception(0) = "Error"
                Exception(1) = "Invalid Security Access for Obtaining Group Names" & vbCrLf & vbCrLf & Reason
                Return Exception
            End If

            ' The listing runs on the calling thread; no read in this class goes through the
            ' configuration queue.
            Return localGetTrendPointGroupNames(ReferenceGroup, CallDirectly)

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureGetTrendPointGroupNames: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Obtaining Group Names"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Wraps localGetGroupNamesProcess so that any exception escaping it becomes the two-element
    ''' array {"Error", message}.
    ''' </summary>
    Private Shared Function localGetGroupNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean, CallDirectly As Boolean) As String()

        Dim ReturnValue(1) As String

        Try

            Return localGetGroupNamesProcess(SecUserName, SecPasswordEncrypted, ReferenceGroup, OverrideSecurityCheck)

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localGetGroupNames: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error obtaining Group Names"}
        End Try

    End Function

    ''' <summary>
    ''' Resolves ReferenceGroup, where an empty string means the base, asks that group for its
    ''' sorted child names filtered by the caller's credentials, and packs the names behind a status
    ''' element.
    ''' </summary>
    Private Shared Function localGetGroupNamesProcess(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean) As String()

        Dim ReturnValue(1) As String

        Try

            Dim GroupNames(-1) As String
            Dim ExportGroup As ClassGroup
            If ReferenceGroup = "" Then
                ExportGroup = FENREVELTags.BaseGroup
            Else
                ExportGroup = GetGroupFromBase(ReferenceGroup)
            End If

            ' A path that does not resolve is reported as a missing group rather than as an empty
            ' list.
            If ExportGroup Is Nothing Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot retrieve Group Names, Group does not exist"
                Return ReturnValue
            End If

            GroupNames = ExportGroup.GetSortedGroupNames(SecUserName, SecPasswordEncrypted, OverrideSecurityCheck, False)
            ' Nothing from GetSortedGroupNames counts as an error here, whereas an empty array
            ' counts as success with no names.
            If GroupNames Is Nothing Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot retrieve Group Names"
                Return ReturnValue
            Else
                ' ReDim to the name count gives one extra slot, because the upper bound equals the
                ' count. Names {"A","B"} give {"Success","A","B"}, and no names give {"Success"}
                ' alone.
                ReDim ReturnValue(GroupNames.GetLength(0))
                ReturnValue(0) = "Success"
                If GroupNames.GetLength(0) > 0 Then
                    GroupNames.CopyTo(ReturnValue, 1)
                End If
                Return ReturnValue
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localGetGroupNamesProcess: Main Exception: " & ex.Message)
            ' ReDim without Preserve replaces the array with two empty slots, so a partly filled
            ' success array is never returned with the error text.
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error obtaining Group Names"
            Return ReturnValue
        End Try

    End Function

    ''' <summary>
    ''' Wraps localGetTrendPointGroupNamesProcess so that an escaping exception becomes {"Error",
    ''' message}.
    ''' </summary>
    Private Shared Function localGetTrendPointGroupNames(ReferenceGroup As String, CallDirectly As Boolean) As String()

        Dim ReturnValue(1) As String

        Try

            Return localGetTrendPointGroupNamesProcess(ReferenceGroup)

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localGetTrendPointGroupNames: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error obtaining Trend Point Group Names"}
        End Try

    End Function

    ''' <summary>
    ''' Resolves ReferenceGroup the same way as localGetGroupNamesProcess and packs the group's
    ''' trend-point group names behind a "Success" element.
    ''' </summary>
    Private Shared Function localGetTrendPointGroupNamesProcess(ReferenceGroup As String) As String()

        Dim ReturnValue(1) As String

        Try

            Dim GroupNames(-1) As String
            Dim ExportGroup As ClassGroup
            If ReferenceGroup = "" Then
                ExportGroup = FENREVELTags.BaseGroup
            Else
                ExportGroup = GetGroupFromBase(ReferenceGroup)
            End If

            If ExportGroup Is Nothing Then
                ReturnValue(0) = "Error"
                ReturnValue(1) = "Cannot retrieve Trend Group Names, Group does not exist"
                Return ReturnValue
            End If

            GroupNames = ExportGroup.GetTrendPointGroupNames()
            ' Nothing from GetTrendPointGroupNames is treated as having no trend groups, so the
            ' caller gets {"Success"} rather than an error, unlike localGetGroupNamesProcess.
            If GroupNames Is Nothing Then
                ReDim ReturnValue(0)
                ReturnValue(0) = "Success"
                Return ReturnValue
            Else
                ' Same layout as the plain listing: element 0 holds the status and the names start
                ' at index 1.
                ReDim ReturnValue(GroupNames.GetLength(0))
                ReturnValue(0) = "Success"
                If GroupNames.GetLength(0) > 0 Then
                    GroupNames.CopyTo(ReturnValue, 1)
                End If
                Return ReturnValue
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localGetTrendPointGroupNamesProcess: Main Exception: " & ex.Message)
            ' The array is reset to two slots so the error message has somewhere to go even after
            ' the one-slot success ReDim.
            ReDim ReturnValue(1)
            ReturnValue(0) = "Error"
            ReturnValue(1) = "Error obtaining Trend Point Group Names"
            Return ReturnValue
        End Try

    End Function

    ''' <summary>
    ''' Builds GroupInfo records for the direct children of ReferenceGroup, in the order given by
    ''' GetSortedGroupNames, so the result has the same sorting and credential filtering as the name
    ''' listing.
    ''' </summary>
    Private Shared Function localGetGroups(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean) As BrilaRel.Get_GroupsResult

        Dim Result As New BrilaRel.Get_GroupsResult()
        Result.Success = False

        Try

            Dim ExportGroup As ClassGroup
            If ReferenceGroup = "" Then
                ExportGroup = FENREVELTags.BaseGroup
            Else
                ExportGroup = GetGroupFromBase(ReferenceGroup)
            End If

            If ExportGroup Is Nothing Then
                Result.ErrorString = "Cannot retrieve Groups, parent Group does not exist"
                Return Result
            End If

            Dim GroupNames() As String = ExportGroup.GetSortedGroupNames(SecUserName, SecPasswordEncrypted, OverrideSecurityCheck, False)
            ' Nothing from GetSortedGroupNames is a failure here too, while an empty array leads
            ' to success with an empty Groups array.
            If GroupNames Is Nothing Then
                Result.ErrorString = "Cannot retrieve Groups"
                Return Result
            End If

            Dim groupInfos As New List(Of BrilaRel.GroupInfo)()
            For Each groupName As String In GroupNames
                ' A name whose lookup returns Nothing is skipped, so Groups can be shorter than
                ' the name list.
                Dim group As ClassGroup = ExportGroup.GetGroup(groupName)
                If group IsNot Nothing Then
                    groupInfos.Add(ConvertToGroupInfo(group))
                End If
            Next

            Result.Success = True
            Result.Groups = groupInfos.ToArray()
            Return Result

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localGetGroups: Main Exception: " & ex.Message)
            Result.ErrorString = "Error obtaining Groups"
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' Forwards all seven arguments unchanged to FENREVELTags.GetGroupNamesAndQualitiesInternal; no
    ''' check or exception handling happens here, so the caller's Catch covers it.
    ''' </summary>
    Private Shared Function localGetGroupNamesAndQualities(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, OverrideSecurityCheck As Boolean, ClientID As String, ReturnRootNode As Boolean, GetAllGroupNames As Boolean) As BrilaRel.Get_GroupNQsResult

        Return FENREVELTags.GetGroupNamesAndQualitiesInternal(SecUserName, SecPasswordEncrypted, ReferenceGroup, OverrideSecurityCheck, ClientID, ReturnRootNode, GetAllGroupNames)

    End Function

    ''' <summary>
    ''' Resolves a dotted path from the base group one segment at a time. It returns Nothing as soon
    ''' as a segment has no matching child, or when an exception occurs. Example: "Area1.Pump"
    ''' splits into {"Area1","Pump"}; GetGroup("Area1") runs on the base, then GetGroup("Pump") runs
    ''' on that result.
    ''' </summary>
    Friend Shared Function GetGroupFromBase(ReferenceGroup As String) As ClassGroup

        Try

            ' A Nothing path fails here at Split, and the Catch then returns Nothing.
            Dim GroupArray() As String = ReferenceGroup.Split(".")

            ' The empty-path test comes after the split; splitting an empty string gives one empty
            ' segment, which the loop would otherwise try to look up as a child name.
            If ReferenceGroup = "" Then Return FENREVELTags.BaseGroup

            Dim GroupName As String
            Dim CurrentGroup As ClassGroup = FENREVELTags.BaseGroup

            For Each GroupName In GroupArray
                CurrentGroup = CurrentGroup.GetGroup(GroupName)
                ' Stopping at the first missing segment means a partly valid path never returns an
                ' intermediate group.
                If CurrentGroup Is Nothing Then Return Nothing
            Next

            Return CurrentGroup

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: GetGroupFromBase: Main Exception: " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Copies a group's fields into the GroupInfo transfer record. The nullable work-center and
    ''' work-unit types become -1 when unset, which is the value SecureUpdateGroupProperties maps
    ''' back to Nothing, so a record can be read, edited and sent back.
    ''' </summary>
    Private Shared Function ConvertToGroupInfo(group As ClassGroup) As BrilaRel.GroupInfo
        Dim groupInfo As New BrilaRel.GroupInfo() With {
            .Name = group.Name,
            .Isa95Level = CInt(group.Isa95Level),
            .Isa95WorkCenterType = If(group.Isa95WorkCenterType Is Nothing, -1, CInt(group.Isa95WorkCenterType)),
            .Isa95WorkUnitType = If(group.Isa95WorkUnitType Is Nothing, -1, CInt(group.Isa95WorkUnitType)),
            .ExportNameOverride = group.ExportNameOverride,
            .SiteId = group.SiteId,
            .WorkUnitId = group.WorkUnitId,
            .EquipmentModuleId = group.EquipmentModuleId,
            .ControlModuleId = group.ControlModuleId
        }
        Return groupInfo
    End Function

    ''' <summary>
    ''' Writes the ISA-95 and export properties from GroupProperties onto the group at GroupPath and
    ''' returns the updated GroupInfo. Unless the check is overridden, it requires the "AddTagGroup"
    ''' permission.
    ''' </summary>
    Friend Shared Function SecureUpdateGroupProperties(SecUserName As String, SecPasswordEncrypted As String, GroupPath As String, GroupProperties As BrilaRel.GroupInfo, OverrideSecurityCheck As Boolean) As BrilaRel.Get_GroupsResult

        Dim Result As New BrilaRel.Get_GroupsResult()
        Result.Success = False

        Try

            'Check if we are overriding the security check
            If OverrideSecurityCheck = False Then
                Dim Reason As String = ""
                Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTagGroup", Reason, False)
                If ValidSecurity = False Then
                    Result.ErrorString = "Invalid Security Access for Updating Group Properties"
                    Return Result
                End If
            End If

            'Get Group from Base using GroupPath
            Dim exportGroup As ClassGroup = GetGroupFromBase(GroupPath)
            If exportGroup Is Nothing Then
                Result.ErrorString = "Group does not exist"
                Return Result
            End If

            'Validate Isa95 Level
            Dim newLevel As Isa95Level = CType(GroupProperties.Isa95Level, Isa95Level)
            ' The group validates the new level before any field is written, so a rejected level
            ' leaves every property as it was and returns the group's own message.
            Dim ValidationError As String = exportGroup.ValidateIsa95Level(newLevel)
            If ValidationError IsNot Nothing Then
                Result.ErrorString = ValidationError
                Return Result
            End If

            'Update Properties
            exportGroup.Isa95Level = newLevel
            ' A negative type value means unset and clears the property; zero and above are cast
            ' to the enum, the reverse of the -1 produced by ConvertToGroupInfo.
            If GroupProperties.Isa95WorkCenterType >= 0 Then
                exportGroup.Isa95WorkCenterType = CType(GroupProperties.Isa95WorkCenterType, Isa95WorkCenterType)
            Else
                exportGroup.Isa95WorkCenterType = Nothing
            End If
            If GroupProperties.Isa95WorkUnitType >= 0 Then
                exportGroup.Isa95WorkUnitType = CType(GroupProperties.Isa95WorkUnitType, Isa95WorkUnitType)
            Else
                exportGroup.Isa95WorkUnitType = Nothing
            End If
            ' The remaining fields are copied exactly as given, so the caller must send the full
            ' record; a field left empty in GroupProperties replaces the stored value.
            exportGroup.ExportNameOverride = GroupProperties.ExportNameOverride
            exportGroup.SiteId = GroupProperties.SiteId
            exportGroup.WorkUnitId = GroupProperties.WorkUnitId
            exportGroup.EquipmentModuleId = GroupProperties.EquipmentModuleId
            exportGroup.ControlModuleId = GroupProperties.ControlModuleId

            Result.Success = True
            ' The response is read back from the group after the writes, so it shows what was
            ' stored.
            Result.Groups = New BrilaRel.GroupInfo() {ConvertToGroupInfo(exportGroup)}
            Return Result

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureUpdateGroupProperties: Main Exception: " & ex.Message)
            Result.ErrorString = "Error Updating Group Properties"
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' Computes which ISA-95 level numbers a group may take, based on the nearest ancestor with a
    ''' level set and, for an existing group, the lowest level set anywhere below it. For a new
    ''' group, GroupPath names the intended parent; for an existing group, it names the group
    ''' itself.
    ''' </summary>
    Friend Shared Function SecureGetValidIsa95Levels(SecUserName As String, SecPasswordEncrypted As String, GroupPath As String, IsNewGroup As Boolean, OverrideSecurityCheck As Boolean) As BrilaRel.Valid_Isa95_Levels_Result

        Dim Result As New BrilaRel.Valid_Isa95_Levels_Result()
        Result.Success = False
        ' -1 in CurrentLevel, ParentLevel and MinLevelFromChildren means not determined. These
        ' fields stay -1 on failure and in the cases that never set them.
        Result.CurrentLevel = -1
        Result.ParentLevel = -1
        Result.MinLevelFromChildren = -1

        Try

            'Check if we are overriding the security check
            If OverrideSecurityCheck = False Then
                Dim Reason As String = ""
                Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTagGroup", Reason, False)
                If ValidSecurity = False Then
                    Result.ErrorString = "Invalid Security Access"
                    Return Result
                End If
            End If

            Dim exportGroup As ClassGroup = Nothing
            Dim parentGroup As ClassGroup = Nothing

            If IsNewGroup = True Then
                'If its a new group then the GroupPath is the parent group path. Get the Parent group from Base using GroupPath.
                If String.IsNullOrEmpty(GroupPath) Then
                    'Top Level Export Group is being added
                    parentGroup = FENREVELTags.BaseGroup
                Else
                    parentGroup = GetGroupFromBase(GroupPath)
                End If
                ' Only a non-empty path that fails to resolve reaches this branch, because an
                ' empty path was mapped to the base above.
                If parentGroup Is Nothing Then
                    Result.ErrorString = "Parent group does not exist"
                    Return Result
                End If
            Else
                'If its not a new group then the GroupPath is the group itself. Get the Group from Base using GroupPath.
                exportGroup = GetGroupFromBase(GroupPath)
                If exportGroup Is Nothing Then
                    Result.ErrorString = "Group does not exist"
                    Return Result
                End If
                'Get the Parent from the group
                parentGroup = exportGroup.Parent
                ' CurrentLevel is reported only for an existing group; a new group has none.
                Result.CurrentLevel = CInt(exportGroup.Isa95Level)
            End If

            'Get the Parent's level
            Dim minLevel As Integer = 1
            Dim parentLevel As Integer = -1
            Dim pGroup As ClassGroup = parentGroup
            ' Level 0 is skipped while climbing, so the nearest non-zero ancestor sets the floor.
            ' Example: a parent at 0 under a grandparent at 2 gives parentLevel 2 and minLevel 3.
            ' If every ancestor is at 0, pGroup ends as Nothing and parentLevel stays -1.
            Do While pGroup IsNot Nothing
                If CInt(pGroup.Isa95Level) = 0 Then
                    pGroup = pGroup.Parent
                    Continue Do
                End If
                parentLevel = CInt(pGroup.Isa95Level)
                Exit Do
            Loop

            If parentGroup IsNot Nothing Then
                ' ParentLevel reports the immediate parent's own level, which can be 0 even when a
                ' higher ancestor set the floor.
                Result.ParentLevel = CInt(parentGroup.Isa95Level)
            End If

            If parentLevel > 0 Then
                minLevel = parentLevel + 1
            End If

            ' 7 is the ceiling when nothing below has a level. For an existing group, the lowest
            ' level set anywhere beneath it lowers the ceiling to one less than that level.
            Dim maxLevel As Integer = 7
            'If its not a new group then get the lowest level from the children
            If exportGroup IsNot Nothing Then
                Dim lowestChildLevel As Integer = GetLowestChildIsa95Level(exportGroup)

                ' Example: descendants at 5 and 6 give lowestChildLevel 5 and maxLevel 4; with
                ' minLevel 3 the result is {0, 3, 4}.
                If lowestChildLevel > 0 Then
                    maxLevel = lowestChildLevel - 1
                    Result.MinLevelFromChildren = lowestChildLevel
                End If
            End If

            'At this point we should have the max level and the min level where the min level is the parent's level + 1 or the current level if its the same group
            Dim validLevelsList As New List(Of Integer)()
            validLevelsList.Add(0) ' Level None is always valid
            ' When minLevel is greater than maxLevel the loop adds nothing, and only 0 is offered.
            For lvl As Integer = minLevel To maxLevel
                validLevelsList.Add(lvl)
            Next
            Result.ValidLevels = validLevelsList.ToArray()

            Result.Success = True
            Return Result

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureGetValidIsa95Levels: Main Exception: " & ex.Message)
            Result.ErrorString = "Error Getting Valid ISA-95 Levels"
            Return Result
        End Try

    End Function

    ''' <summary>
    ''' Returns the smallest non-zero ISA-95 level among all descendants of parentGroup, searched
    ''' depth-first, or 0 when none is set. Example: children at 0 and 4, with a grandchild at 3
    ''' under the first child, give 3.
    ''' </summary>
    Friend Shared Function GetLowestChildIsa95Level(parentGroup As ClassGroup) As Integer

        Dim lowestLevel As Integer = 0

        Try

            For Each childGroup In parentGroup.GetGroups()
                If childGroup Is Nothing Then Continue For

                'Check this child's level
                If CInt(childGroup.Isa95Level) <> 0 Then
                    Dim childLevel As Integer = CInt(childGroup.Isa95Level)
                    ' lowestLevel 0 means nothing has been found yet, so the first non-zero level
                    ' is taken as it is.
                    If lowestLevel = 0 OrElse childLevel < lowestLevel Then
                        lowestLevel = childLevel
                    End If
                End If

                'Recurse into sub-groups
                Dim subLowest As Integer = GetLowestChildIsa95Level(childGroup)
                If subLowest > 0 Then
                    If lowestLevel = 0 OrElse subLowest < lowestLevel Then
                        lowestLevel = subLowest
                    End If
                End If
            Next

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: GetLowestChildIsa95Level: Exception: " & ex.Message)
        End Try

        ' An exception ends the search early, and the lowest level found before it is still
        ' returned.
        Return lowestLevel

    End Function

    ''' <summary>
    ''' Adds GroupName under ReferenceGroup after two checks: the "AddTagGroup" permission through
    ''' ValidUserID, then browse access to the parent path through CheckIfOKToBrowse, with
    ''' localMasterOverride passed to the browse check.
    ''' </summary>
    Friend Shared Function SecureAddGroup(SecUserName As String, SecPasswordEncrypted As String, GroupName As String, ReferenceGroup As String, CallDirectly As Boolean, localMasterOverride As Boolean) As String()

        Dim Exception(1) As String

        Try

            Dim Reason As String = ""
            Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "AddTagGroup", Reason, False)
            If ValidSecurity = False Then
                Exception(0) = "Error"
                Exception(1) = "Invalid Security Access for Adding Group" & vbCrLf & vbCrLf & Reason
                Return Exception
            End If

            'Check Security to see if access to add group
            Dim aboveOK As Boolean = FENREVELSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, ReferenceGroup, localMasterOverride)

            ' The browse check is made on ReferenceGroup, the parent path, because the new group's
            ' path does not exist yet.
            If aboveOK = False Then
                Exception(0) = "Error"
                Exception(1) = "Invalid Security Access for Adding Group"
                Return Exception
            End If

            Dim RetValue() As String = localAddGroup(GroupName, ReferenceGroup, CallDirectly)

            ' Transaction and OPC UA tracking entries are written only when element 0 is
            ' "Success", so refused or failed adds leave no entry.
            If m_LogTransactionsConfig = True Then
                If RetValue IsNot Nothing Then
                    If RetValue(0) = "Success" Then
                        LogTransaction("Tag Group: " & GroupName & " added by User: " & SecUserName & " to Group: " & ReferenceGroup)
                    End If
                End If
            End If

            If OPCUATracking = True Then
                If RetValue IsNot Nothing Then
                    If RetValue(0) = "Success" Then
                        LogCustomString("OPCUATracking", "Tag Group: " & GroupName & " added by User: " & SecUserName & " to Group: " & ReferenceGroup)
                    End If
                End If
            End If

            Return RetValue

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureAddGroup: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Adding Group"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Rejects a blank name, then either runs the add inline or hands it to the configuration queue
    ''' and waits for the reply.
    ''' </summary>
    Friend Shared Function localAddGroup(GroupName As String, ReferenceGroup As String, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            If GroupName = "" Then
                Exception(0) = "Error"
                Exception(1) = "Cannot Add Group, Group Name is Blank"
                Return Exception
            End If

            ' The add runs on this thread when CallDirectly is True or FENREVELRuntime.m_Stopped
            ' is set; otherwise the request goes through the queue.
            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localAddGroupProcess(GroupName, ReferenceGroup)
            Else
                'Add Request to Queue
                Dim passing_parameters(1) As Object
                ' Parameters are packed in the order GroupName, ReferenceGroup. The request
                ' carries the name "localAddGroup" and a new GUID string that keys its reply.
                passing_parameters(0) = GroupName
                passing_parameters(1) = ReferenceGroup
                Dim uniquename As String = System.Guid.NewGuid.ToString

                ' The enqueue runs under a lock on the queue object, so concurrent callers never
                ' enqueue at the same time.
                SyncLock FENREVELTags.m_TagConfigQueue
                    FENREVELTags.m_TagConfigQueue.Enqueue(New ClassNameAndObject("localAddGroup", passing_parameters, uniquename))
                End SyncLock

                'Poll Response Dictionary for Response
                Do
                    ' The thread sleeps in 50 ms steps until an entry with the same GUID appears
                    ' in m_TagConfigResponses; the only way out of the loop is that entry
                    ' arriving.
                    Threading.Thread.Sleep(50)
                Loop Until FENREVELTags.m_TagConfigResponses.ContainsKey(uniquename)

                ' The reply is removed once read, so answered requests do not pile up in the
                ' dictionary, and its Value is cast to the String() status array that is returned.
                Dim Result As ClassNameAndObject = DirectCast(FENREVELTags.m_TagConfigResponses.Item(uniquename), ClassNameAndObject)
                FENREVELTags.m_TagConfigResponses.Remove(uniquename)

                Return CType(Result.Value, String())
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localAddGroup: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Adding Group"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Performs the add on the resolved parent group. A name equal, after ToUpper, to
    ''' OASLDC.RemoteSCADAHostingStringUpperCase is refused before any lookup.
    ''' </summary>
    Friend Shared Function localAddGroupProcess(GroupName As String, ReferenceGroup As String) As String()

        Dim Exception(1) As String

        Try

            If GroupName.ToUpper = OASLDC.RemoteSCADAHostingStringUpperCase Then
                Exception(0) = "Error"
                Exception(1) = "Cannot Add Group with Group Name " & GroupName
                Return Exception
            End If

            Dim exportGroup As ClassGroup
            If ReferenceGroup = "" Then
                exportGroup = FENREVELTags.BaseGroup
            Else
                exportGroup = GetGroupFromBase(ReferenceGroup)
            End If

            ' An unresolved parent gives the same message as a refused add, so the two cases look
            ' the same to the caller.
            If exportGroup Is Nothing Then
                Exception(0) = "Error"
                Exception(1) = "Group was not added"
                Return Exception
            End If

            ' Success returns a one-element array while each failure returns two; callers here
            ' look only at element 0.
            If exportGroup.AddGroup(GroupName) = True Then
                ReDim Exception(0)
                Exception(0) = "Success"
                Return Exception
            End If

            Exception(0) = "Error"
            Exception(1) = "Group was not added"
            Return Exception

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localAddGroupProcess: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Adding Group"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Removes GroupName from ReferenceGroup after checking the "DeleteTagGroup" permission.
    ''' Logging follows the same success-only rule as SecureAddGroup.
    ''' </summary>
    Friend Shared Function SecureRemoveGroup(SecUserName As String, SecPasswordEncrypted As String, GroupName As String, ReferenceGroup As String, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            Dim Reason As String = ""
            Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteTagGroup", Reason, False)
            If ValidSecurity = False Then
                Exception(0) = "Error"
                Exception(1) = "Invalid Security Access for Deleting Group" & vbCrLf & vbCrLf & Reason
                Return Exception
            End If

            Dim RetValue() As String = localRemoveGroup(GroupName, ReferenceGroup, CallDirectly)

            If m_LogTransactionsConfig = True Then
                If RetValue IsNot Nothing Then
                    If RetValue(0) = "Success" Then
                        LogTransaction("Tag Group: " & GroupName & " removed by User: " & SecUserName & " from Group: " & ReferenceGroup)
                    End If
                End If
            End If

            If OPCUATracking = True Then
                If RetValue IsNot Nothing Then
                    If RetValue(0) = "Success" Then
                        LogCustomString("OPCUATracking", "Tag Group: " & GroupName & " removed by User: " & SecUserName & " from Group: " & ReferenceGroup)
                    End If
                End If
            End If

            Return RetValue

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureRemoveGroup: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Deleting Group"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Batch form of SecureRemoveGroup. One permission check covers every name, and the log entries
    ''' name only the user, not the groups.
    ''' </summary>
    Friend Shared Function SecureRemoveGroups(SecUserName As String, SecPasswordEncrypted As String, GroupNames() As String, ReferenceGroups() As String, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            Dim Reason As String = ""
            Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "DeleteTagGroup", Reason, False)
            If ValidSecurity = False Then
                Exception(0) = "Error"
                Exception(1) = "Invalid Security Access for Deleting Groups" & vbCrLf & vbCrLf & Reason
                Return Exception
            End If

            Dim RetValue() As String = localRemoveGroups(GroupNames, ReferenceGroups, CallDirectly)

            If m_LogTransactionsConfig = True Then
                If RetValue IsNot Nothing Then
                    If RetValue(0) = "Success" Then
                        LogTransaction("Tag Groups removed by User: " & SecUserName)
                    End If
                End If
            End If

            If OPCUATracking = True Then
                If RetValue IsNot Nothing Then
                    If RetValue(0) = "Success" Then
                        LogCustomString("OPCUATracking", "Tag Groups removed by User: " & SecUserName)
                    End If
                End If
            End If

            Return RetValue

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureRemoveGroups: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Deleting Groups"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Uses the same inline-or-queued dispatch as localAddGroup, under the request name
    ''' "localRemoveGroup" with parameters GroupName, ReferenceGroup.
    ''' </summary>
    Friend Shared Function localRemoveGroup(GroupName As String, ReferenceGroup As String, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            If GroupName = "" Then
                Exception(0) = "Error"
                Exception(1) = "Cannot Delete Group, Group Name is Blank"
                Return Exception
            End If

            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localRemoveGroupProcess(GroupName, ReferenceGroup)
            Else
                'Add Request to Queue
                Dim passing_parameters(1) As Object
                passing_parameters(0) = GroupName
                passing_parameters(1) = ReferenceGroup
                Dim uniquename As String = System.Guid.NewGuid.ToString

                SyncLock FENREVELTags.m_TagConfigQueue
                    FENREVELTags.m_TagConfigQueue.Enqueue(New ClassNameAndObject("localRemoveGroup", passing_parameters, uniquename))
                End SyncLock

                'Poll Response Dictionary for Response
                Do
                    ' Waits in 50 ms steps for the reply keyed by this request's GUID, as in
                    ' localAddGroup.
                    Threading.Thread.Sleep(50)
                Loop Until FENREVELTags.m_TagConfigResponses.ContainsKey(uniquename)

                Dim Result As ClassNameAndObject = DirectCast(FENREVELTags.m_TagConfigResponses.Item(uniquename), ClassNameAndObject)
                FENREVELTags.m_TagConfigResponses.Remove(uniquename)

                Return CType(Result.Value, String())
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localRemoveGroup: Main Exception: " & ex.Message)
            ReDim Exception(1)
            Exception(0) = "Error"
            Exception(1) = "Error Removing Group"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Delegates the removal to FENREVELTags.RemoveGroupProcessInternal and returns its status
    ''' array. There is no exception handling here, so the caller's Catch covers it.
    ''' </summary>
    Friend Shared Function localRemoveGroupProcess(GroupName As String, ReferenceGroup As String) As String()

        Return FENREVELTags.RemoveGroupProcessInternal(GroupName, ReferenceGroup)

    End Function

    ''' <summary>
    ''' Runs or queues a batch removal. An empty GroupNames array is refused; a Nothing array fails
    ''' at GetLength, and the Catch reports it as "Error Deleting Groups".
    ''' </summary>
    Friend Shared Function localRemoveGroups(GroupNames() As String, ReferenceGroups() As String, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            If GroupNames.GetLength(0) < 1 Then
                Exception(0) = "Error"
                Exception(1) = "Cannot Delete Groups, No Group Names Were Specified"
                Return Exception
            End If

            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localRemoveGroupsProcess(GroupNames, ReferenceGroups)
            Else
                'Add Request to Queue
                Dim passing_parameters(1) As Object
                ' Both arrays travel in one parameter array under the request name
                ' "localRemoveGroups", names first and references second.
                passing_parameters(0) = GroupNames
                passing_parameters(1) = ReferenceGroups
                Dim uniquename As String = System.Guid.NewGuid.ToString

                SyncLock FENREVELTags.m_TagConfigQueue
                    FENREVELTags.m_TagConfigQueue.Enqueue(New ClassNameAndObject("localRemoveGroups", passing_parameters, uniquename))
                End SyncLock

                'Poll Response Dictionary for Response
                Do
                    ' Waits in 50 ms steps for the reply keyed by this request's GUID, as in
                    ' localAddGroup.
                    Threading.Thread.Sleep(50)
                Loop Until FENREVELTags.m_TagConfigResponses.ContainsKey(uniquename)

                Dim Result As ClassNameAndObject = DirectCast(FENREVELTags.m_TagConfigResponses.Item(uniquename), ClassNameAndObject)
                FENREVELTags.m_TagConfigResponses.Remove(uniquename)

                Return CType(Result.Value, String())
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localRemoveGroups: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Deleting Groups"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Removes each GroupNames(i) from ReferenceGroups(i), or from the base group when
    ''' ReferenceGroups is empty. Example: names {"A","B"} with no references remove A and B from
    ''' the base; with references {"X","Y.Z"}, A is removed from X and B from Y.Z.
    ''' </summary>
    Friend Shared Function localRemoveGroupsProcess(GroupNames() As String, ReferenceGroups() As String) As String()

        Dim Exception(1) As String

        Try

            Dim OKtoContinue As Boolean = True
            Dim exportGroup As ClassGroup

            If ReferenceGroups.GetLength(0) < 1 Then
                exportGroup = FENREVELTags.BaseGroup
            Else
                ' When references are given, both arrays must be the same length; a mismatch is
                ' refused before anything is removed.
                If GroupNames.GetLength(0) <> ReferenceGroups.GetLength(0) Then
                    Exception(0) = "Error"
                    Exception(1) = "Cannot Delete Groups, Group Names and Reference Groups are not the same number"
                    Return Exception
                End If
            End If

            Dim GroupName As String
            Dim Temp As Integer = 0
            For Temp = 0 To GroupNames.GetLength(0) - 1
                GroupName = GroupNames(Temp)
                ' Index Temp always has a reference at this point, since the two lengths are
                ' either equal or ReferenceGroups is empty and the base is used.
                If ReferenceGroups.GetLength(0) > Temp Then
                    exportGroup = GetGroupFromBase(ReferenceGroups(Temp))
                Else
                    exportGroup = FENREVELTags.BaseGroup
                End If

                ' A failure does not stop the loop. Later names are still removed and earlier
                ' removals stay in place, but the result becomes the error array.
                If exportGroup Is Nothing Then
                    Exception(0) = "Error"
                    Exception(1) = "Could Not Delete One of the Groups, Group did not exist"
                    OKtoContinue = False
                Else
                    If exportGroup.RemoveGroup(GroupName) = False Then
                        Exception(0) = "Error"
                        Exception(1) = "Could Not Delete One of the Groups, Group did not exist"
                        OKtoContinue = False
                    End If
                End If
            Next

            ' OKtoContinue is only ever cleared, never set back, so a single failure anywhere
            ' makes the whole call report Error.
            If OKtoContinue Then
                ReDim Exception(0)
                Exception(0) = "Success"
            End If

            Return Exception

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localRemoveGroupsProcess: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Error Deleting Groups"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Renames OldGroupName to NewGroupName within ReferenceGroup after the "RenameTagGroup"
    ''' permission check. A success is written to the transaction log only, with no OPC UA tracking
    ''' entry.
    ''' </summary>
    Friend Shared Function SecureRenameGroup(SecUserName As String, SecPasswordEncrypted As String, OldGroupName As String, NewGroupName As String, ReferenceGroup As String, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            Dim Reason As String = ""
            Dim ValidSecurity As Boolean = FENREVELUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "RenameTagGroup", Reason, False)
            If ValidSecurity = False Then
                Exception(0) = "Error"
                Exception(1) = "Invalid Security Access for Renaming Group" & vbCrLf & vbCrLf & Reason
                Return Exception
            End If

            ' The credentials are passed down with the request, because the rename worker receives
            ' them as well.
            Dim RetValue() As String = localRenameGroup(SecUserName, SecPasswordEncrypted, OldGroupName, NewGroupName, ReferenceGroup, CallDirectly)

            If m_LogTransactionsConfig = True Then
                If RetValue IsNot Nothing Then
                    If RetValue(0) = "Success" Then
                        LogTransaction("Tag Group: " & OldGroupName & " renamed to Tag Group: " & NewGroupName & " by User: " & SecUserName & " in Group: " & ReferenceGroup)
                    End If
                End If
            End If

            Return RetValue

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: SecureRenameGroup: Main Exception: " & ex.Message)
            Exception(0) = "Error"
            Exception(1) = "Invalid Security Access for Renaming Group"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Rejects a blank old or new name, then runs the rename inline or through the configuration
    ''' queue in the same way as localAddGroup.
    ''' </summary>
    Friend Shared Function localRenameGroup(SecUserName As String, SecPasswordEncrypted As String, OldGroupName As String, NewGroupName As String, ReferenceGroup As String, CallDirectly As Boolean) As String()

        Dim Exception(1) As String

        Try

            If (NewGroupName = "") Or (OldGroupName = "") Then
                Exception(0) = "Error"
                Exception(1) = "Cannot Rename Group, Group Name is blank"
                Return Exception
            End If

            If CallDirectly Or FENREVELRuntime.m_Stopped Then
                Return localRenameGroupProcess(SecUserName, SecPasswordEncrypted, OldGroupName, NewGroupName, ReferenceGroup)
            Else
                'Add Request to Queue
                Dim passing_parameters(4) As Object
                ' Five parameters are packed in the order user, encrypted password, old name, new
                ' name, reference group, under the request name "localRenameGroup".
                passing_parameters(0) = SecUserName
                passing_parameters(1) = SecPasswordEncrypted
                passing_parameters(2) = OldGroupName
                passing_parameters(3) = NewGroupName
                passing_parameters(4) = ReferenceGroup
                Dim uniquename As String = System.Guid.NewGuid.ToString

                SyncLock FENREVELTags.m_TagConfigQueue
                    FENREVELTags.m_TagConfigQueue.Enqueue(New ClassNameAndObject("localRenameGroup", passing_parameters, uniquename))
                End SyncLock

                'Poll Response Dictionary for Response
                Do
                    ' Waits in 50 ms steps for the reply keyed by this request's GUID, as in
                    ' localAddGroup.
                    Threading.Thread.Sleep(50)
                Loop Until FENREVELTags.m_TagConfigResponses.ContainsKey(uniquename)

                Dim Result As ClassNameAndObject = DirectCast(FENREVELTags.m_TagConfigResponses.Item(uniquename), ClassNameAndObject)
                FENREVELTags.m_TagConfigResponses.Remove(uniquename)

                Return CType(Result.Value, String())
            End If

        Catch ex As Exception
            If m_LogErrors Then LogError("TagGroups: localRenameGroup: Main Exception: " & ex.Message)
            ReDim Exception(1)
            Exception(0) = "Error"
            Exception(1) = "Error Renaming Group"
            Return Exception
        End Try

    End Function

    ''' <summary>
    ''' Delegates the rename, credentials included, to FENREVELTags.RenameGroupProcessInternal and
    ''' returns its status array unchanged; exceptions are left to the caller's Catch.
    ''' </summary>
    Friend Shared Function localRenameGroupProcess(SecUserName As String, SecPasswordEncrypted As String, OldGroupName As String, NewGroupName As String, ReferenceGroup As String) As String()

        Return FENREVELTags.RenameGroupProcessInternal(SecUserName, SecPasswordEncrypted, OldGroupName, NewGroupName, ReferenceGroup)

    End Function


End Class
