Imports System.Text

Partial Class OASTags

#Region "Classic Tags Structures and Code"

    ''' <summary>
    ''' Root group of the tag hierarchy. The lookups below use it whenever the group path is "".
    ''' </summary>
    Friend Shared BaseGroup As ClassGroup

    ''' <summary>
    ''' Keyed by full tag path, as in "Group.SubGroup.Tag". The values are cast to ClassTag. Lookups
    ''' and key snapshots in this file take SyncLock on this dictionary.
    ''' </summary>
    Friend Shared m_Tags As New Dictionary(Of String, Object)

#Region "Classic Tags Structures and Code - Base Routines for Tags"

    Friend Shared Function Tags_TagExists(FullTagPath As String) As Boolean

        ' The lock keeps the lookup from racing writers on other threads that add or remove tags.
        SyncLock (m_Tags)

            If (m_Tags.ContainsKey(FullTagPath) = True) Then

                Return True

            End If

            Return False

        End SyncLock

    End Function
    '**************************************************************************************
    'This routine retrieves a particular tag based upon the Full Tag Path                 *
    '**************************************************************************************
    Friend Shared Function Tags_GetTag(FullTagPath As String) As ClassTag

        SyncLock (m_Tags)

            If (m_Tags.ContainsKey(FullTagPath) = True) Then

                ' The key check and the read happen under the same lock, so the tag cannot be
                ' removed between them.
                Return CType(m_Tags(FullTagPath), ClassTag)

            End If

            Return Nothing

        End SyncLock

    End Function
    '********************************************************************************************************
    'This function is used to retrieve a list of tags from a particular group that the user has access to
    'The inputs are:
    'Sec UserName - the security user name
    'Sec Password Encrypted - the security password
    'Reference Group - the string path to which will be used as a base to which tags are returned
    'GetAllTagsInThisGroupAndSubGroups - if true, get all tags in this group and all subgroups,
    'if false, get all tags only from this group
    'UseSecurity - whether to use security or override security
    'SortTags - whether or not to sort the tags returned.  Note this can be a time-consuming operation
    ' Returns the set of Tags
    '********************************************************************************************************
    Friend Shared Function Tags_GetTags(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, GetAllTagsInThisGroupAndSubGroups As Boolean, UseSecurity As Boolean, SortTags As Boolean) As ClassTag()

        ' Inside this method BaseGroup means this local flag, not the shared root ClassGroup
        ' field. An empty ReferenceGroup selects tags whose path has no period.
        Dim BaseGroup As Boolean = False
        If (ReferenceGroup = "") Then
            BaseGroup = True
        End If

        'We normally check security, unless security is off
        Dim CheckSec As Boolean = True
        ' The per-tag browse check runs only when UseSecurity is True and SecurityEnableAll is
        ' False. So in the checks below, the override argument Not UseSecurity is always False.
        If (UseSecurity = True) Then
            If (ModuleCommon.SecurityEnableAll = True) Then
                CheckSec = False
            End If
        Else
            CheckSec = False
        End If

        ' The trailing period stops group "Line1" from matching tags under "Line10". Only
        ' "Line1.xxx" passes StartsWith.
        Dim ReferenceGroupWithPeriod As String = ReferenceGroup & "."

        Dim FullTagPath As String
        Dim ListOfTags As New List(Of ClassTag)
        Dim TagNames() As String = Array.Empty(Of String)

        If (SortTags = True) Then
            ' In the sorted path, Tags_GetTagNames already applies security, depth and sorting,
            ' and returns full names. Its names are fetched before this method takes the lock.
            TagNames = Tags_GetTagNames(SecUserName, SecPasswordEncrypted, ReferenceGroup, GetAllTagsInThisGroupAndSubGroups, False, Not UseSecurity)
        End If

        SyncLock (m_Tags)

            If (m_Tags.Count > 0) Then

                'Use full tag names in order to sort the tags
                If (SortTags = True) Then

                    'Add to the list, checking to make sure the key and tag exists
                    ' This is very important because tags could be deleted in multiple threads...
                    For Each FullTagPath In TagNames
                        ' A name from the snapshot above may have been removed by another thread
                        ' since, so it is skipped rather than indexed.
                        If (m_Tags.ContainsKey(FullTagPath) = True) Then

                            ListOfTags.Add(CType(m_Tags(FullTagPath), ClassTag))

                        End If
                    Next

                Else

                    ' In the unsorted path, results come back in dictionary enumeration order.
                    For Each myDictionaryEntry As KeyValuePair(Of String, Object) In m_Tags

                        FullTagPath = myDictionaryEntry.Key

                        If (BaseGroup = True) Then

                            If (GetAllTagsInThisGroupAndSubGroups = True Or ModuleCommon_Utils.CountCharacter(FullTagPath, CChar(".")) = 0) Then

                                If (CheckSec = True) Then

                                    'Check Security
                                    If (OASSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, FullTagPath, Not UseSecurity) = True) Then
                                        ListOfTags.Add(CType(myDictionaryEntry.Value, ClassTag))
                                    End If

                                Else

                                    ListOfTags.Add(CType(myDictionaryEntry.Value, ClassTag))

                                End If
                            End If
                        Else

                            If (FullTagPath.StartsWith(ReferenceGroupWithPeriod) = True) Then
                                ' A direct child has exactly one more period than its group. For
                                ' example, ReferenceGroup "Plant.Line1" has 1 period, so
                                ' "Plant.Line1.Temp" (2) is taken. "Plant.Line1.Sub.Temp" (3) is
                                ' taken only when GetAllTagsInThisGroupAndSubGroups is True.
                                If (GetAllTagsInThisGroupAndSubGroups = True Or ModuleCommon_Utils.CountCharacter(FullTagPath, CChar(".")) = ModuleCommon_Utils.CountCharacter(ReferenceGroup, CChar(".")) + 1) Then
                                    If (CheckSec = True) Then
                                        'Check Security
                                        If (OASSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, FullTagPath, Not UseSecurity) = True) Then
                                            ListOfTags.Add(CType(myDictionaryEntry.Value, ClassTag))
                                        End If

                                    Else

                                        ListOfTags.Add(CType(myDictionaryEntry.Value, ClassTag))

                                    End If
                                End If

                            End If


                        End If

                    Next

                End If
            End If

        End SyncLock

        Return ListOfTags.ToArray()

    End Function

    ''' <summary>
    ''' Any name containing "STRING", in any case, maps to "String". The other names must match the
    ''' Select cases exactly in upper case, or the result is "Unknown". For example, "dint" gives
    ''' "Unknown".
    ''' </summary>
    Friend Shared Function GetOPCSystemsDataType(ByVal LogixDataType As String) As String
        Dim ReturnType As String
        If (LogixDataType.ToUpper.Contains("STRING") = True) Then
            ReturnType = "String"
        Else
            ' Some different source types share a result: DINT, DWORD and INT all give "Integer",
            ' and UDINT and UINT both give "UInteger".
            Select Case LogixDataType
                Case "BOOL"
                    ReturnType = "Boolean"
                Case "SINT"
                    ReturnType = "Short"
                Case "DINT"
                    ReturnType = "Integer"
                Case "REAL"
                    ReturnType = "Single"
                Case "LINT"
                    ReturnType = "Long"
                Case "USINT"
                    ReturnType = "UShort"
                Case "UDINT"
                    ReturnType = "UInteger"
                Case "ULINT"
                    ReturnType = "ULong"
                Case "LREAL"
                    ReturnType = "Double"
                Case "DWORD"
                    ReturnType = "Integer"
                Case "INT"
                    ReturnType = "Integer"
                Case "UINT"
                    ReturnType = "UInteger"
                Case Else
                    ReturnType = "Unknown"
            End Select
        End If

        Return ReturnType

    End Function

    ''' <summary>
    ''' Returns "STR" for any name containing "STRING" in any case, and "AUTO" for everything else.
    ''' LogixDataType must not be Nothing.
    ''' </summary>
    Friend Shared Function GetLogixDataType(ByVal LogixDataType As String) As String
        If (LogixDataType.ToUpper.Contains("STRING")) Then
            Return "STR"
        End If

        Return "AUTO"

    End Function
    '***************************************************************************************************************************
    'Return the number of tags in the system
    '***************************************************************************************************************************
    Friend Shared Function Tags_GetCount() As Integer

        ' Counts only entries in m_Tags. GetTagCount also adds array items.
        Return m_Tags.Count

    End Function
    '***************************************************************************************************************************
    'Return the number of tags in the system including Array Items
    '***************************************************************************************************************************
    Friend Shared Function GetTagCount() As Integer

        ' Adds ListOfArrayItemsInUse.Count to the dictionary count, so array items are counted on
        ' top of the tags.
        Return m_Tags.Count + ListOfArrayItemsInUse.Count

    End Function
    '***************************************************************************************************************************
    'Return the number of tags in the system that are a member of a particular group
    '***************************************************************************************************************************
    Friend Shared Function Tags_GetNumberOfTagsInGroup(ByVal ReferenceGroup As String) As Integer

        ' Counts direct children of ReferenceGroup only, with no security check. An empty
        ' ReferenceGroup counts tags with no period in their path.
        Dim BaseGroup As Boolean = False
        If (ReferenceGroup = "") Then
            BaseGroup = True
        End If

        Dim TagNames() As String = Array.Empty(Of String)
        SyncLock (m_Tags)

            If (m_Tags.Count > 0) Then

                ' Keys are copied under the lock, and counting runs on the copy after the lock is
                ' released. The count reflects the moment of the copy.
                ReDim TagNames(CType(m_Tags.Count - 1, Integer))
                m_Tags.Keys.CopyTo(TagNames, 0)

            End If

        End SyncLock

        Dim ReferenceGroupWithPeriod As String = ReferenceGroup & "."

        Dim FullTagPath As String
        Dim Count As Integer = 0
        For Each FullTagPath In TagNames

            If (BaseGroup = True) Then

                If (ModuleCommon_Utils.CountCharacter(FullTagPath, CChar("."))) = 0 Then


                    Count += 1

                End If
            Else

                If (FullTagPath.StartsWith(ReferenceGroupWithPeriod) = True) Then
                    If (ModuleCommon_Utils.CountCharacter(FullTagPath, CChar(".")) = ModuleCommon_Utils.CountCharacter(ReferenceGroup, CChar(".")) + 1) Then
                        Count += 1
                    End If

                End If

            End If

        Next

        Return Count

    End Function


    '***************************************************************************************************************************
    'We should use this method to return tag names, so that we can control access with a security check.
    '***************************************************************************************************************************
    Friend Shared Function SecureGetTagNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, localGetAllTagNames As Boolean, OverrideSecurityCheck As Boolean, CallDirectly As Boolean) As String()

        ' A failure result has two elements: "Error" at index 0 and the message at index 1.
        ' Callers tell it from success by element 0.
        Dim DefaultReturn(1) As String

        Try
            'Security Check
            If (OverrideSecurityCheck = False) Then
                Dim ErrorString As String = ""

                ' User validation runs only when OverrideSecurityCheck is False. With the override
                ' set, the names go straight to localGetTagNames.
                If (OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", ErrorString, False) = False) Then
                    DefaultReturn(0) = "Error"
                    DefaultReturn(1) = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & ErrorString
                    Return DefaultReturn
                End If
            End If

            Return localGetTagNames(SecUserName, SecPasswordEncrypted, ReferenceGroup, localGetAllTagNames, OverrideSecurityCheck, CallDirectly)

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: SecureGetTagNames: Main Exception: " & ex.Message)
            End If

            DefaultReturn(0) = "Error"
            DefaultReturn(1) = "Error Obtaining Tag Names"
            Return DefaultReturn
        End Try

    End Function
    '***************************************************************************************************************************
    'This routine is used to retrieve a list of tags from a particular group
    'The inputs are:
    'Sec UserName - the security user name
    'Sec Password Encrypted - the security password
    'Reference Group - the string path to which will be used as a base to which tags are returned
    'GetAllTagsInThisGroupSubGroups - if true, get all tags in this group and all subgroups,
    'if false, get all tags only from this group
    'ReturnShortTagNames - whether or not to return short tag names of long tag names, depending upon the request from client
    'OverrideSecurityCheck - whether or not to return tag names without checking with security
    'Outputs returned as a list of strings.  If the user has no view access to a particular tag, no name is returned
    '***************************************************************************************************************************
    Friend Shared Function Tags_GetTagNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, GetAllTagsInThisGroupSubGroups As Boolean, ReturnShortTagNames As Boolean, OverrideSecurityCheck As Boolean) As String()

        ' Unlike Tags_GetTags, the per-tag check is skipped when OverrideSecurityCheck is True as
        ' well as when SecurityEnableAll is True.
        Dim BaseGroup As Boolean = False
        If (ReferenceGroup = "") Then
            BaseGroup = True
        End If

        'We normally check security, unless the directive to override security is on, or security is off
        Dim CheckSec As Boolean = True
        If (OverrideSecurityCheck = True) Or (ModuleCommon.SecurityEnableAll = True) Then
            CheckSec = False
        End If

        Dim ReferenceGroupWithPeriod As String = ReferenceGroup & "."

        Dim ListOfTagNames As New List(Of String)
        Dim FullTagPath As String
        Dim TagNames() As String = Array.Empty(Of String)
        SyncLock (m_Tags)

            If (m_Tags.Count > 0) Then

                ' The keys are snapshotted so that the browse security calls below run without
                ' holding the m_Tags lock.
                ReDim TagNames(CType(m_Tags.Count - 1, Integer))
                m_Tags.Keys.CopyTo(TagNames, 0)

            End If

        End SyncLock

        For Each FullTagPath In TagNames

            If (BaseGroup = True) Then

                ' With an empty ReferenceGroup and GetAllTagsInThisGroupSubGroups True, every tag
                ' in the system is a candidate.
                If (GetAllTagsInThisGroupSubGroups = True Or ModuleCommon_Utils.CountCharacter(FullTagPath, CChar(".")) = 0) Then

                    If (CheckSec = True) Then

                        'Check Security
                        If (OASSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, FullTagPath, OverrideSecurityCheck) = True) Then

                            ListOfTagNames.Add(FullTagPath)

                        End If

                    Else

                        ListOfTagNames.Add(FullTagPath)

                    End If

                End If
            Else

                If (FullTagPath.StartsWith(ReferenceGroupWithPeriod) = True) Then
                    If (GetAllTagsInThisGroupSubGroups = True Or ModuleCommon_Utils.CountCharacter(FullTagPath, CChar(".")) = ModuleCommon_Utils.CountCharacter(ReferenceGroup, CChar(".")) + 1) Then

                        If (CheckSec = True) Then
                            'Check Security
                            If (OASSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, FullTagPath, OverrideSecurityCheck) = True) Then

                                ListOfTagNames.Add(FullTagPath)

                            End If

                        Else

                            ListOfTagNames.Add(FullTagPath)

                        End If
                    End If

                End If

            End If

        Next

        'If we get here, we need to do further processing
        If (ReturnShortTagNames = True) Then

            ' Shortening happens before the final sort, so the order is by short name. With
            ' subgroups included, different tags can give the same short name. For example,
            ' "A.Temp" and "B.Temp" both become "Temp".
            Dim ShortenedTagName As String
            Dim LastPeriod As Integer
            'Return Short Tag Names only from these particular Tags
            For i = 0 To ListOfTagNames.Count - 1
                ShortenedTagName = ListOfTagNames(i)
                ' A name with no period is already short and is left unchanged.
                LastPeriod = ShortenedTagName.LastIndexOf(".")

                If (LastPeriod > -1) Then
                    ListOfTagNames(i) = ShortenedTagName.Substring(LastPeriod + 1)
                End If

            Next

        End If

        'Now sort the list of tag names
        ListOfTagNames.Sort()

        Return ListOfTagNames.ToArray()

    End Function

    '***************************************************************************************************************************
    'Search for tag names in the system that contain a given substring.
    '***************************************************************************************************************************
    Friend Shared Function SearchTagNames(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Substring As String, ByVal Limit As Integer) As String()

        ' A Nothing or empty search string returns no names instead of matching every tag.
        If (String.IsNullOrEmpty(Substring)) Then
            Return Array.Empty(Of String)
        End If

        Dim TagNames() As String = Array.Empty(Of String)


        SyncLock (m_Tags)

            If (m_Tags.Count > 0) Then
                ReDim TagNames(CType(m_Tags.Count - 1, Integer))
                m_Tags.Keys.CopyTo(TagNames, 0)
            End If

        End SyncLock

        Dim CheckSec As Boolean

        ' The browse check is skipped only when SecurityEnableAll is True. This method takes no
        ' override argument.
        CheckSec = Not SecurityEnableAll

        Dim Result As List(Of String) = New List(Of String)
        For Each tagName In TagNames

            ' The match is ordinal and ignores case, and may occur anywhere in the full path,
            ' including group segments.
            If (tagName.IndexOf(Substring, StringComparison.OrdinalIgnoreCase) >= 0) Then

                If (CheckSec = False OrElse OASSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, tagName, False) = True) Then

                    Result.Add(tagName)

                    ' The limit applies in dictionary order before the sort. The result is the
                    ' first Limit hits found, sorted, not the first Limit names alphabetically. A
                    ' Limit of zero or less still returns one name.
                    If (Result.Count >= Limit) Then

                        Exit For

                    End If

                End If

            End If

        Next

        Result.Sort()

        Return Result.ToArray

    End Function
    ''' <summary>
    ''' Returns every full tag path with no security check, as a copy taken under the lock. An empty
    ''' dictionary gives an empty array.
    ''' </summary>
    Friend Shared Function GetAllTagPaths() As String()

        Dim TagPaths() As String = Array.Empty(Of String)

        SyncLock (m_Tags)

            If (m_Tags.Count > 0) Then

                ReDim TagPaths(CType(m_Tags.Count - 1, Integer))
                m_Tags.Keys.CopyTo(TagPaths, 0)

            End If

        End SyncLock

        Return TagPaths

    End Function

    '***************************************************************************************************************************
    'This routine returns ALL tag names from a particular group that starts with a particular string
    '****************************************************************************************************************************
    Friend Shared Function GetTagNamesFromGroupThatStartWith(ThatStartsWithString As String) As String()

        ' Returns full paths of tags that start with ThatStartsWithString, found by walking groups
        ' rather than m_Tags. An empty string returns every tag in every group, starting from
        ' BaseGroup.
        Try
            Dim DefaultReturnList() As String = {}

            Dim SelectedGroup As ClassGroup
            Dim ModifiedSelectedGroup As ClassGroup
            Dim SelectedGroupString As String

            Dim OverridelocalParamsWithGroupPath As Boolean = False
            Dim ModifiedThatStartsWithString As String

            'Create arrays to the status list from the group hierarchy (include subgroups)
            Dim ReturnList As New List(Of String)

            Dim SearchOnlyBaseGroupTags As Boolean = False

            Try
                ' When SearchOnlyBaseGroupTags is True, every tag and every subgroup is taken with
                ' no prefix filter.
                If (ThatStartsWithString = "") Then
                    SelectedGroupString = ""
                    SearchOnlyBaseGroupTags = True
                Else
                    OverridelocalParamsWithGroupPath = True

                    SelectedGroupString = ThatStartsWithString

                    'Create a modified ThatStartsWith String by taking out the last item
                    Dim sb As StringBuilder = New StringBuilder

                    'Break the path into components
                    Dim ModifiedBrowsePathComponents() As String = ThatStartsWithString.Split(".", StringSplitOptions.None)

                    ' The parent path is the input without its last segment. "Plant.Line1.Te"
                    ' gives "Plant.Line1", and an input with no period gives "", which means
                    ' BaseGroup.
                    If (ModifiedBrowsePathComponents.GetLength(0) < 2) Then
                        'There is only one component, so there is a zero length string
                        ModifiedThatStartsWithString = ""
                    Else

                        ModifiedThatStartsWithString = ""

                        For i = 0 To (ModifiedBrowsePathComponents.GetLength(0) - 2)
                            If (i > 0) Then
                                sb.Append(".")
                            End If
                            sb.Append(ModifiedBrowsePathComponents(i))

                        Next i

                        ModifiedThatStartsWithString = sb.ToString()

                    End If

                End If

            Catch ex As Exception
                If (OASLogs.m_LogErrors = True) Then
                    OASLogs.LogError("Tags: GetTagNamesFromGroupThatStartWith: Main Exception: " & ex.Message)
                End If

                ' A zero-length array, the same shape as the outer failure result.
                Return New String(-1) {}
            End Try

            'Select a group
            If (SelectedGroupString = "") Then
                ' The group named by the whole input may not exist. A Nothing group is skipped by
                ' the IsNot Nothing check in the walk.
                SelectedGroup = BaseGroup
            Else
                'Get the group pointer based upon the string.
                SelectedGroup = OASTagGroups.GetGroupFromBase(SelectedGroupString)
            End If

            If (OverridelocalParamsWithGroupPath = True) Then
                If (ModifiedThatStartsWithString = "") Then
                    'Then, the modified group is the base group
                    ModifiedSelectedGroup = BaseGroup
                Else
                    ModifiedSelectedGroup = OASTagGroups.GetGroupFromBase(ModifiedThatStartsWithString)
                End If
            End If

            'The reason we repeat this algorithm in a loop is because the override involving the ThatStartsWithString option will only go one level back
            'and we want to go all the way back!

            Dim WorkingLevelGroupsCount As Integer
            Dim WorkingGroups() As ClassGroup
            Dim WorkingNames() As String

            ' Pass 0 walks the group named by the full input. Pass 1 walks its parent and keeps
            ' only paths starting with the input. Partial names like "Plant.Li" are found only by
            ' pass 1.
            For OverrideCount = 0 To 1

                WorkingLevelGroupsCount = 1
                ReDim WorkingGroups(0)
                ReDim WorkingNames(0)

                If (OverrideCount = 0) Then
                    WorkingGroups(0) = SelectedGroup
                    WorkingNames(0) = SelectedGroupString
                Else
                    ' With an empty input there is no parent path, so only pass 0 runs.
                    If (OverridelocalParamsWithGroupPath = False) Then
                        Exit For
                    Else
                        WorkingGroups(0) = ModifiedSelectedGroup
                        WorkingNames(0) = ModifiedThatStartsWithString
                    End If
                End If

                Dim Groups As New List(Of ClassGroup)
                Dim GroupNames As New List(Of String)

                'This first loop will go back to all child groups and add tags to the tagname if it meets the starts with criteria
                While WorkingLevelGroupsCount > 0
                    Groups.Clear()
                    GroupNames.Clear()

                    For SelectedGroupIndex = 0 To WorkingLevelGroupsCount - 1

                        Dim SelectedSubGroup As ClassGroup
                        Dim SelectedGroup_TotalName As String
                        Dim SelectedWorkingGroup As ClassGroup



                        SelectedWorkingGroup = WorkingGroups(SelectedGroupIndex)

                        ' Entries can be Nothing when the group path did not resolve. Skipping
                        ' them keeps the walk going for the other groups.
                        If (SelectedWorkingGroup IsNot Nothing) Then

                            SelectedGroup_TotalName = WorkingNames(SelectedGroupIndex)

                            'Get the tags
                            Dim TagNames() As String = SelectedWorkingGroup.GetTagNames()

                            Dim TagName As String, GroupName As String

                            Dim FullTagName As String

                            If Not TagNames Is Nothing Then

                                For Each TagName In TagNames
                                    ' Groups at the root level have an empty total name, so no
                                    ' leading period is added.
                                    If (SelectedGroup_TotalName = "") Then
                                        FullTagName = TagName
                                    Else
                                        FullTagName = SelectedGroup_TotalName & "." & TagName
                                    End If

                                    If (SearchOnlyBaseGroupTags = True) Then
                                        ReturnList.Add(FullTagName)
                                    Else
                                        ' This StartsWith uses the default string comparison,
                                        ' which is case-sensitive, unlike SearchTagNames.
                                        If (FullTagName.StartsWith(ThatStartsWithString) = True) Then ReturnList.Add(FullTagName)
                                    End If

                                Next

                            End If

                            Dim SubGroups() As String = SelectedWorkingGroup.GetGroupNames()

                            For Each GroupName In SubGroups

                                If (SelectedGroup_TotalName = "") Then
                                    FullTagName = GroupName
                                Else
                                    FullTagName = SelectedGroup_TotalName & "." & GroupName
                                End If


                                ' A subgroup is descended into only if its own path starts with
                                ' the input. For example, with input "Plant.Li", "Plant.Line1" is
                                ' walked and "Plant.Other" is not. If the input names an existing
                                ' group, both passes reach its tags, so those names can appear
                                ' twice.
                                If (SearchOnlyBaseGroupTags = True Or FullTagName.StartsWith(ThatStartsWithString) = True) Then

                                    SelectedSubGroup = SelectedWorkingGroup.GetGroup(GroupName)

                                    If (SelectedSubGroup IsNot Nothing) Then

                                        'Add to the list of groups waiting to be searched
                                        Groups.Add(SelectedSubGroup)
                                        GroupNames.Add(FullTagName)

                                    End If

                                End If


                            Next


                        End If

                    Next

                    'Increase the working group sets to create the next list
                    WorkingLevelGroupsCount = Groups.Count

                    'Redimension the arrays involved
                    WorkingGroups = Groups.ToArray
                    ' Names stay aligned with groups by index. WorkingNames(i) is always the full
                    ' path of WorkingGroups(i).
                    WorkingNames = GroupNames.ToArray


                End While

            Next

            Return ReturnList.ToArray

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: GetTagNamesFromGroupThatStartWith: Main Exception: " & ex.Message)
            End If

            Return Array.Empty(Of String)
        End Try

    End Function

    '***************************************************************************************************************************
    'This is an a public routine to access the local tags - it is the routine that should be used for checking security inside the driver.
    'The names are routed through a policy that ensures that the names are only returned if the user has access to them.
    'Both tag names and parameter names are returned
    'OTHERWISE A one-element list is returned with Success or Error as the first element followed by other elements
    '***************************************************************************************************************************
    Friend Shared Function SecureGetTagAndParameterNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, BrowseValuesOnly As Boolean, CallDirectly As Boolean, localMasterOverride As Boolean) As String()

        Try

            Dim DefaultReturn(1) As String

            'Security Check
            Dim ErrorString As String = ""

            ' Unlike SecureGetTagNames, this method has no override, so user validation always
            ' runs.
            If (OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTagNames", ErrorString, False) = False) Then
                DefaultReturn(0) = "Error"
                DefaultReturn(1) = "Invalid Security Access for Obtaining Tag Names" & vbCrLf & vbCrLf & ErrorString
                Return DefaultReturn
            End If

            Return localGetTagAndParameterNames(SecUserName, SecPasswordEncrypted, ReferenceGroup, BrowseValuesOnly, CallDirectly, localMasterOverride)

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: SecureGetTagAndParameterNames: Main Exception: " & ex.Message)
            End If

            ' An exception here gives a zero-length array, not the two-element "Error" pair.
            Return Array.Empty(Of String)
        End Try

    End Function
    '****************************************************************************************************
    'THIS IS THE MAIN TRENDING ROUTINE.  THIS ROUTINE RETURNS A LIST OF ALL OF THE TAGS THAT CAN BE TRENDED.  ONLY TAG NAMES ARE RETURNED TO PREVENT SECURITY BREACHES.
    'ONCE THE TAG NAMES ARE RETURNED, THE PARAMETER NAMES CAN BE RETRIEVED WITH ROUTINE GETTAGANDPARAMETERNAMES (full context is now returned so that
    'the user uses his security access in constructing a full context to the read tag values).
    'OTHERWISE A one-element list is returned with Success or Error as the first element followed by other elements
    '****************************************************************************************************
    Friend Shared Function SecureGetTrendPointTagNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, GetAllTagNames As Boolean, SortNames As Boolean, CallDirectly As Boolean, localMasterOverride As Boolean) As String()

        ' Same result shape as SecureGetTagNames: either "Error" plus a message, or "Success"
        ' followed by the names.
        Dim DefaultReturn(1) As String

        Try
            'Security Check
            Dim ErrorString As String = ""
            If (OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetTrendPointTagNames", ErrorString, False) = False) Then
                DefaultReturn(0) = "Error"
                DefaultReturn(1) = "Invalid Security Access for Obtaining Trend Tag Names" & vbCrLf & vbCrLf & ErrorString
                Return DefaultReturn
            End If
            Return localGetTrendPointTagNames(SecUserName, SecPasswordEncrypted, ReferenceGroup, GetAllTagNames, SortNames, CallDirectly, localMasterOverride)

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: SecureGetTrendPointTagNames: Main Exception: " & ex.Message)
            End If
            DefaultReturn(0) = "Error"
            DefaultReturn(1) = "Error Obtaining Trend Tag Names"
            Return DefaultReturn
        End Try
    End Function

    '***************************************************************************************************************************
    'This is an a public routine to access the local tags - it is the routine that should be used for checking security inside the driver.
    'NOTE: Parameter names contained on the tag do not come back through the Security Check
    '***************************************************************************************************************************
    Friend Shared Function GetTrendPointParameterNames(TagName As String, ReferenceGroup As String, CallDirectly As Boolean) As String()

        Try

            ' No user validation runs on this path. Every failure ends in a zero-length array.
            Return GetTrendPointParameterNamesProcess(TagName, ReferenceGroup)

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: GetTrendPointParameterNames: Main Exception: " & ex.Message)
            End If

            Return Array.Empty(Of String)
        End Try

    End Function
    ''' <summary>
    ''' A missing group, a Nothing list and an empty list all give the same zero-length array.
    ''' </summary>
    Private Shared Function GetTrendPointParameterNamesProcess(TagName As String, ReferenceGroup As String) As String()

        Try

            Dim DefaultReturnList() As String = {}

            Dim ReturnList() As String
            Dim SelectedGroup As ClassGroup

            If (ReferenceGroup = "") Then
                SelectedGroup = BaseGroup
            Else
                'Get the group pointer based upon the string.
                SelectedGroup = OASTagGroups.GetGroupFromBase(ReferenceGroup)
            End If

            If (SelectedGroup Is Nothing) Then
                Return DefaultReturnList
            End If

            ReturnList = SelectedGroup.GetTrendPointParameterNames(TagName)

            If (ReturnList Is Nothing) Then
                Return DefaultReturnList
            Else
                If (ReturnList.GetLength(0) > 0) Then Return ReturnList
            End If

            Return DefaultReturnList

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: GetTrendPointParameterNames: Main Exception: " & ex.Message)
            End If

            Return Array.Empty(Of String)
        End Try

    End Function

    '***************************************************************************************************************************
    'We should use this method to return tag names, so that we can control access with a security check.
    '***************************************************************************************************************************
    Private Shared Function localGetTagNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, localGetAllTagNames As Boolean, OverrideSecurityCheck As Boolean, CallDirectly As Boolean) As String()

        Dim DefaultReturn(1) As String

        Try
            Return localGetTagNamesProcess(SecUserName, SecPasswordEncrypted, ReferenceGroup, localGetAllTagNames, OverrideSecurityCheck)

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: localGetTagNames: Main Exception: " & ex.Message)
            End If

            DefaultReturn(0) = "Error"
            DefaultReturn(1) = "Error obtaining Tag Names"
            Return DefaultReturn
        End Try

    End Function
    ''' <summary>
    ''' Success is "Success" at index 0 followed by the names. An empty group gives the one-element
    ''' array {"Success"}.
    ''' </summary>
    Private Shared Function localGetTagNamesProcess(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, localGetAllTagNames As Boolean, OverrideSecurityCheck As Boolean) As String()

        Dim DefaultReturn(1) As String

        Try

            Dim DefaultReturnList() As String = {}

            Dim ReturnList() As String
            Dim SelectedGroup As ClassGroup

            If (ReferenceGroup = "") Then
                SelectedGroup = BaseGroup
            Else
                'Get the group pointer based upon the string.
                SelectedGroup = OASTagGroups.GetGroupFromBase(ReferenceGroup)
            End If

            If (SelectedGroup Is Nothing) Then
                DefaultReturn(0) = "Error"
                DefaultReturn(1) = "Could not return Tag Names, Group does not exist"
                Return DefaultReturn
            End If

            ' Security filtering and sorting for this path happen inside the group's
            ' GetSortedTagNames, not in m_Tags.
            ReturnList = SelectedGroup.GetSortedTagNames(SecUserName, SecPasswordEncrypted, localGetAllTagNames, OverrideSecurityCheck)

            If (ReturnList Is Nothing) Then
                DefaultReturn(0) = "Error"
                DefaultReturn(1) = "Could not return Tag Names"
                Return DefaultReturn
            End If

            'Convert the return list into a Tag Names With Informational Display Return Code type
            ReDim DefaultReturn(ReturnList.GetLength(0))

            ' ReDim to the upper bound n gives n + 1 elements. With 3 names the array has 4
            ' elements: "Success" at 0 and the names at 1 to 3.
            DefaultReturn(0) = "Success"
            If (ReturnList.GetLength(0) > 0) Then ReturnList.CopyTo(DefaultReturn, 1)

            Return DefaultReturn

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: localGetTagNames: Main Exception: " & ex.Message)
            End If

            DefaultReturn(0) = "Error"
            DefaultReturn(1) = "Error obtaining Tag Names"
            Return DefaultReturn
        End Try

    End Function

    '***************************************************************************************************************************
    'This is an a public routine to access the local tags - it is the routine that should be used for checking security inside the driver.
    'The names are routed through a policy that ensures that the names are only returned if the user has access to them.
    'Both tag names and parameter names are returned
    'OTHERWISE A one-element list is returned with Success or Error as the first element followed by other elements
    '***************************************************************************************************************************
    Private Shared Function localGetTagAndParameterNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, BrowseValuesOnly As Boolean, CallDirectly As Boolean, localMasterOverride As Boolean) As String()

        Dim DefaultReturn(1) As String

        Try
            Return localGetTagAndParameterNamesProcess(SecUserName, SecPasswordEncrypted, ReferenceGroup, BrowseValuesOnly, localMasterOverride)

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: localGetTagAndParameterNames: Main Exception: " & ex.Message)
            End If

            DefaultReturn(0) = "Error"
            DefaultReturn(1) = "Error getting tag names"
            Return DefaultReturn
        End Try

    End Function
    ''' <summary>
    ''' The browse check on the group path itself runs before the group is resolved. A denied user
    ''' therefore cannot tell a missing group from a forbidden one.
    ''' </summary>
    Private Shared Function localGetTagAndParameterNamesProcess(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, BrowseValuesOnly As Boolean, localMasterOverride As Boolean) As String()

        Dim DefaultReturn(1) As String

        Try

            Dim DefaultReturnList() As String = {}

            'First check if the user has access to the reference group in general.
            'If not, then return an empty list
            If (OASSecurity.Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, ReferenceGroup, localMasterOverride) = False) Then
                ' A zero-length array, not an "Error" pair. Callers must handle a result with no
                ' element 0.
                DefaultReturn = New String(-1) {} 'empty list without any elements
                Return DefaultReturn
            End If

            Dim ReturnList() As String
            Dim SelectedGroup As ClassGroup

            If (ReferenceGroup = "") Then
                SelectedGroup = BaseGroup
            Else
                'Get the group pointer based upon the string.
                SelectedGroup = OASTagGroups.GetGroupFromBase(ReferenceGroup)
            End If

            If (SelectedGroup Is Nothing) Then
                DefaultReturn(0) = "Error"
                DefaultReturn(1) = "Cannot retrieve Tag Names and Parameter Names, Group does not exist"
                Return DefaultReturn
            End If

            ' Names come from the group's GetTagAndParameterNames and pass through no per-tag
            ' browse check here. Only the group-level check above applies.
            ReturnList = SelectedGroup.GetTagAndParameterNames(BrowseValuesOnly)

            If (ReturnList Is Nothing) Then
                DefaultReturn(0) = "Error"
                DefaultReturn(1) = "Cannot retrieve Tag Names and Parameter Names"
                Return DefaultReturn
            End If

            'Convert the return list into a Tag Names With Informational Display Return Code type
            ReDim DefaultReturn(ReturnList.GetLength(0))

            ' Same layout as the tag-name result: "Success" at index 0, and the names from index 1
            ' onward.
            DefaultReturn(0) = "Success"
            If (ReturnList.GetLength(0) > 0) Then ReturnList.CopyTo(DefaultReturn, 1)

            Return DefaultReturn


        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: localGetTagAndParameterNames: Main Exception: " & ex.Message)
            End If

            DefaultReturn(0) = "Error"
            DefaultReturn(1) = "Error getting tag names"
            Return DefaultReturn
        End Try

    End Function

    '***************************************************************************************************************************
    'This is an a public routine to access the local tags - it is the routine that should be used for checking security inside the driver.
    'The names are routed through a policy that ensures that the names are only returned if the user has access to them.
    'OTHERWISE A one-element list is returned with Success or Error as the first element followed by other elements
    '***************************************************************************************************************************
    Private Shared Function localGetTrendPointTagNames(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, GetAllTagNames As Boolean, SortNames As Boolean, CallDirectly As Boolean, localMasterOverride As Boolean) As String()

        Dim DefaultReturn(1) As String

        Try
            Return localGetTrendPointTagNamesProcess(SecUserName, SecPasswordEncrypted, ReferenceGroup, GetAllTagNames, SortNames, localMasterOverride)

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: localGetTrendPointTagNames: Main Exception: " & ex.Message)
            End If

            DefaultReturn(0) = "Error"
            DefaultReturn(1) = "Error obtaining trend tag names"
            Return DefaultReturn
        End Try

    End Function
    Private Shared Function localGetTrendPointTagNamesProcess(SecUserName As String, SecPasswordEncrypted As String, ReferenceGroup As String, GetAllTagNames As Boolean, SortNames As Boolean, localMasterOverride As Boolean) As String()

        Dim DefaultReturn(1) As String

        Try

            Dim DefaultReturnList() As String = {}

            Dim ReturnList() As String
            Dim SelectedGroup As ClassGroup

            If (ReferenceGroup = "") Then
                SelectedGroup = BaseGroup
            Else
                'Get the group pointer based upon the string.
                SelectedGroup = OASTagGroups.GetGroupFromBase(ReferenceGroup)
            End If

            If (SelectedGroup Is Nothing) Then
                DefaultReturn(0) = "Error"
                DefaultReturn(1) = "Cannot retrieve Trend Tag Names, Group does not exist"
                Return DefaultReturn
            End If

            ' The group's GetTrendPointTagNames receives the credentials and localMasterOverride,
            ' and applies its own filtering and optional sorting.
            ReturnList = SelectedGroup.GetTrendPointTagNames(SecUserName, SecPasswordEncrypted, GetAllTagNames, SortNames, localMasterOverride)

            If (ReturnList Is Nothing) Then
                DefaultReturn(0) = "Error"
                DefaultReturn(1) = "Cannot retrieve Trend Tag Names"
                Return DefaultReturn
            End If

            'Convert the return list into a Tag Names With Informational Display Return Code type
            ReDim DefaultReturn(ReturnList.GetLength(0))

            ' "Success" at index 0 and the trend names from index 1. An empty list gives
            ' {"Success"}.
            DefaultReturn(0) = "Success"
            If (ReturnList.GetLength(0) > 0) Then ReturnList.CopyTo(DefaultReturn, 1)

            Return DefaultReturn

        Catch ex As Exception
            If (OASLogs.m_LogErrors = True) Then
                OASLogs.LogError("Tags: localGetTrendPointTagNames: Main Exception: " & ex.Message)
            End If

            DefaultReturn(0) = "Error"
            DefaultReturn(1) = "Error obtaining trend tag names"
            Return DefaultReturn
        End Try

    End Function

#End Region

#End Region

End Class
