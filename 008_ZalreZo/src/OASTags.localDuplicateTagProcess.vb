' Copies either one tag (Version 1) or every tag under a group path (Version 2) to a new name in
' the shared m_Tags dictionary, reporting the outcome through a Result_And_ErrorString instead of
' throwing. Each copy is rebuilt as a new ClassTag from the source tag's GetDataToStore list,
' renamed, then added while m_Tags is locked, followed by TagSetChanged and CheckForUpdateNeeded.
' Version 2 also creates the group hierarchy the copies need. Once runtime has started, new tags
' are activated and refreshed after the lock is released. A Version other than 1 or 2 adds nothing
' and still returns Success.
Option Strict Off
Option Explicit On
Imports BrilaRel.Utilities
Imports BrilaRel.Tags

Partial Friend Class OASTags

    ''' <summary>
    ''' NewTagName and OldTagName are single tag names for Version 1 and group paths for Version 2.
    ''' </summary>
    Private Shared Function localDuplicateTagProcess(NewTagName As String, OldTagName As String, Version As Int16) As BrilaRel.Result_And_ErrorString

        Dim ReturnResult As New BrilaRel.Result_And_ErrorString

        Try

            Dim CurrentTime As DateTime
            ' One timestamp is taken up front so every copy made in this call is stamped with the
            ' same time.
            If TimeStampIsUTC Then
                CurrentTime = DateTime.UtcNow
            Else
                CurrentTime = DateTime.Now
            End If

            Dim NewTag As ClassTag

            If Version = 1 Then

                'Restricted Licensing Number of Tags Check
                If OASLicense.RestrictedNumberOfTags > 0 And OASRuntime.m_InRuntime Then
                    ' This check runs before the lock is taken and refuses when the count already
                    ' equals the limit, e.g. limit 100 with 100 tags fails; `And` evaluates both
                    ' sides.
                    If GetTagCount() >= OASLicense.RestrictedNumberOfTags Then
                        ReturnResult.ErrorString = "Restricted Number of Tags Exceeded when adding a tag. Allowed Tags: " & OASLicense.RestrictedNumberOfTags.ToString & " Actual Tags: " & m_Tags.Count.ToString & " Array Elements in use: " & ModuleCommon.ListOfArrayItemsInUse.Count.ToString
                        Return ReturnResult
                    End If
                End If

                ' The existence checks and the add share this lock, so another caller cannot claim
                ' NewTagName between the check and the add.
                SyncLock m_Tags

                    'Check that the old tag exists and the new tag name is not in use
                    If m_Tags.ContainsKey(OldTagName) Then
                        If m_Tags.ContainsKey(NewTagName) Then
                            ReturnResult.ErrorString = NewTagName & " already exists"
                            Return ReturnResult
                        End If
                    Else
                        ReturnResult.ErrorString = OldTagName & " does not exist"
                        Return ReturnResult
                    End If

                    Dim EntireTagList As New List(Of Object)
                    ' The copy is built from the old tag's stored data rather than sharing the old
                    ' ClassTag object, so both tags can change independently.
                    EntireTagList = DirectCast(m_Tags(OldTagName), ClassTag).GetDataToStore

                    Dim StartingPointForData As Int32 = 1
                    NewTag = New ClassTag(EntireTagList.ToArray(), StartingPointForData, CurrentTime, False)

                    ' The new tag has not been added yet when SetName fails, so returning here
                    ' leaves m_Tags unchanged.
                    If NewTag.SetName(NewTagName, CurrentTime) = False Then
                        ReturnResult.ErrorString = "Tag name was blank"
                        Return ReturnResult
                    End If

                    'Add the new tag to the group
                    m_Tags.Add(NewTagName, NewTag)
                    TagSetChanged()

                    NewTag.Value.CheckForUpdateNeeded()

                End SyncLock

                ' Activation and refresh happen outside the lock, only when runtime is running.
                If RuntimeStarted Then
                    ActivateRuntimeTags(New ClassTag() {NewTag}, CurrentTime, True)
                    NewTag.RefreshValues(False, False, False, "")
                End If

            ElseIf Version = 2 Then

                'check old tag,
                'check new tag
                'Add all top level items
                'Expand and add all sub items that are objects

                Dim TagPath_Old As String = OldTagName
                Dim TagPath_New As String = NewTagName

                Dim OldGroup As ClassGroup = OASTagGroups.GetGroupFromBase(TagPath_Old)

                'Make sure old group exists
                If OldGroup Is Nothing Then
                    ReturnResult.ErrorString = TagPath_Old & " does not exist"
                    Return ReturnResult
                End If

                'Make sure new group doesnt exist
                If OASTagGroups.GetGroupFromBase(TagPath_New) IsNot Nothing Then
                    ReturnResult.ErrorString = "Group: " & TagPath_New & " already exists"
                    Return ReturnResult
                End If

                ' Collects every group path the copies need: the new root, each old sub group
                ' mapped to the new root, and each copy's reference path.
                Dim ReferenceToSubTags As New HashSet(Of String)

                If ReferenceToSubTags.Contains(TagPath_New) = False Then
                    ReferenceToSubTags.Add(TagPath_New)
                End If

                For Each S In OldGroup.GetAllSubGroupNames

                    ' The old prefix is swapped for the new one, e.g. old "Plant.Line1", new
                    ' "Plant.Line2", sub group "Plant.Line1.Motors" gives "Plant.Line2.Motors".
                    Dim TitleToCheck As String = TagPath_New & S.Remove(0, TagPath_Old.Length)
                    If ReferenceToSubTags.Contains(TitleToCheck) = False Then
                        ReferenceToSubTags.Add(TitleToCheck)
                    End If
                Next

                ' The trailing dot keeps "Plant.Line1" from matching tags under "Plant.Line10".
                Dim OldGroupName As String = TagPath_Old & "."
                Dim NewGroupName As String = TagPath_New

                Dim EntireTagList As New List(Of Object)
                Dim TagsToAdd As New List(Of Object)
                Dim TagsAdded As New List(Of ClassTag)

                Dim InDataToStore As Int32 = 1

                SyncLock m_Tags

                    For Each t In m_Tags
                        If t.Key.StartsWith(OldGroupName) Then

                            EntireTagList = DirectCast(t.Value, ClassTag).GetDataToStore

                            InDataToStore = 1
                            Dim NewInstancedTag As ClassTag = New ClassTag(EntireTagList.ToArray(), InDataToStore, CurrentTime, False)

                            ' Renaming uses the same prefix swap, so "Plant.Line1.Motors.Speed"
                            ' becomes "Plant.Line2.Motors.Speed"; unlike Version 1, SetName's
                            ' result is not checked.
                            Dim Name As String = NewInstancedTag.FullTagPath.Remove(0, TagPath_Old.Length)
                            Name = TagPath_New & Name
                            NewInstancedTag.SetName(Name, CurrentTime)

                            ' A copy with a non-empty ReferencePath adds that path to the set, so
                            ' the group loop below creates it too.
                            If NewInstancedTag.ReferencePath <> "" Then
                                If ReferenceToSubTags.Contains(NewInstancedTag.ReferencePath) = False Then
                                    ReferenceToSubTags.Add(NewInstancedTag.ReferencePath)
                                End If
                            End If

                            TagsToAdd.Add(NewInstancedTag)

                        End If
                    Next

                    'Check Restricted Number of Tags Exceed
                    If OASLicense.RestrictedNumberOfTags > 0 And OASRuntime.m_InRuntime Then
                        ' Here the limit is exceeded only when the total goes above it, e.g. limit
                        ' 100 with 90 tags allows 10 copies but not 11; nothing is added if it
                        ' fails.
                        If TagsToAdd.Count + GetTagCount() > OASLicense.RestrictedNumberOfTags Then
                            ReturnResult.ErrorString = "Restricted Number of Tags Exceeded when adding a tag. Allowed Tags: " & OASLicense.RestrictedNumberOfTags.ToString & " Tags in Group to Duplicate: " & TagsToAdd.Count.ToString & " Actual Tags: " & m_Tags.Count.ToString & " Array Elements in use: " & ModuleCommon.ListOfArrayItemsInUse.Count.ToString
                            Return ReturnResult
                        End If
                    End If

                    For Each t As ClassTag In TagsToAdd
                        ' Names already present are skipped silently, so TagsAdded can hold fewer
                        ' tags than TagsToAdd.
                        If Not m_Tags.ContainsKey(t.FullTagPath) Then

                            'Add the new tag to the group
                            m_Tags.Add(t.FullTagPath, t)
                            TagSetChanged()

                            t.Value.CheckForUpdateNeeded()

                            TagsAdded.Add(t)

                        End If
                    Next

                End SyncLock

                ' The set always holds at least TagPath_New, so this block always runs.
                If ReferenceToSubTags.Count > 0 Then
                    'Create Empty Groups

                    Dim ParentGroup As String
                    Dim P As ClassGroup

                    ' The parent is everything before the last dot, e.g. "Plant.Line2" gives
                    ' "Plant"; a name without a dot hangs off the base group.
                    If NewGroupName.Contains(".") Then
                        Dim LastDot = NewGroupName.LastIndexOf(".")
                        ParentGroup = NewGroupName.Remove(LastDot)
                    Else
                        ParentGroup = ""
                    End If

                    If ParentGroup = "" Then
                        P = BaseGroup
                    Else
                        P = OASTagGroups.GetGroupFromBase(ParentGroup)
                        If P Is Nothing Then
                            ' The parent group does not exist yet, so full paths are built from the base group.
                            ParentGroup = ""
                            P = BaseGroup
                        End If
                    End If

                    For Each r In ReferenceToSubTags

                        Dim NewRef As String
                        If ParentGroup = "" Then
                            NewRef = r
                        Else
                            ' Strips the parent and its dot so the walk starts below P, e.g.
                            ' "Plant.Line2.Motors" becomes "Line2.Motors".
                            NewRef = r.Remove(0, ParentGroup.Length + 1)
                        End If

                        Dim g = P
                        ' Each dot-separated segment is created only if missing and then descended
                        ' into, so shared prefixes across paths are created once.
                        For Each gi In NewRef.Split(".")
                            If g.CheckIfGroupExists(gi) = False Then
                                g.AddGroup(gi)
                            End If

                            g = g.GetGroup(gi)

                        Next
                    Next

                End If

                ' Only tags actually added in the loop above are activated and refreshed.
                If RuntimeStarted Then
                    ActivateRuntimeTags(TagsAdded.ToArray, CurrentTime, True)
                    For Each t In TagsAdded
                        t.RefreshValues(False, False, False, "")
                    Next
                End If

            End If

            ReturnResult.Success = True

            Return ReturnResult

        Catch ex As Exception

            ' Success stays at its default, and the exception message follows two blank lines in
            ' the returned text.
            ReturnResult.ErrorString = "Error duplicating tag" & vbNewLine & vbNewLine & ex.Message

            Return ReturnResult

        End Try

    End Function

End Class
