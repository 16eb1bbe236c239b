' Models one node in a tree of named groups that organize tags. Each group keeps its direct
' subgroups in a locked dictionary and a link to its parent. The tags themselves sit in a shared
' keyed store, reached through the Tags_ helpers and m_Tags, under a dotted full name built from
' every ancestor except the root. Tag operations here first turn a short name into that full name,
' mostly through GetBaseName, so where a group sits in the tree decides which stored tags it sees.
' Subtree queries walk the tree level by level or recurse through GetGroups and
' GetSortedGroupNames, and the public methods generally log failures and return False, Nothing or
' an empty array rather than throwing. Two persistence paths exist: ISerializable binary data,
' whose tags are parked until CheckForOldSerialization runs on the linked tree, and a flat object
' list written by GetDataToStore and read back by the list constructor.
Option Explicit On
Option Strict On

Imports System.Runtime.Serialization

<Serializable()>
Friend Class ClassGroup
    Implements ISerializable




    ''' <summary>
    ''' An empty name makes GetBaseName return "" for this group, so its tags are then addressed as
    ''' if it were the root.
    ''' </summary>
    Private m_Name As String    'Set By Constructor Only - Name of this Group
    ''' <summary>
    ''' Direct subgroups, keyed by short name with the dictionary's default string matching, which
    ''' is ordinal and case-sensitive; values are ClassGroup instances stored as Object and cast
    ''' back on read. Every access in this class except CheckForOldSerialization takes a SyncLock on
    ''' this dictionary.
    ''' </summary>
    Private colGroups As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Nothing marks the root. The root's name is left out of every full name, so tags placed
    ''' directly in the root are keyed by their bare name.
    ''' </summary>
    Private m_Parent As ClassGroup 'Only gets Set by constructor call and deserialization.
    ''' <summary>
    ''' Tags read by the ISerializable constructor wait here, because that constructor runs before
    ''' the parent sets m_Parent and so cannot compute full names; CheckForOldSerialization later
    ''' moves them into m_Tags and empties the list.
    ''' </summary>
    Private m_TagsLoadedFromOldSerialization As New List(Of Object)

    ' ISA-95 / Batch taxonomy (groups only)
    Private m_Isa95Level As Isa95Level = Isa95Level.Unassigned
    ''' <summary>
    ''' Nothing means no type is set; both persistence formats write Nothing as -1, and on reading
    ''' any negative value leaves the field at Nothing.
    ''' </summary>
    Private m_Isa95WorkCenterType As Nullable(Of Isa95WorkCenterType) = Nothing
    Private m_Isa95WorkUnitType As Nullable(Of Isa95WorkUnitType) = Nothing
    ''' <summary>
    ''' These strings may stay Nothing; both writers store them as they are, and the list reader
    ''' uses TryCast, so a slot that is not a string reads back as Nothing.
    ''' </summary>
    Private m_ExportNameOverride As String = Nothing
    Private m_SiteId As String = Nothing
    Private m_WorkUnitId As String = Nothing
    Private m_EquipmentModuleId As String = Nothing
    Private m_ControlModuleId As String = Nothing

    Public ReadOnly Property Name() As String
        Get
            Name = m_Name
        End Get
    End Property

    Public ReadOnly Property Parent() As ClassGroup
        Get
            Parent = m_Parent
        End Get
    End Property

    ' ---------------------------------------------------------------
    ' ISA-95 Level Validation
    '
    ' Returns Nothing if the proposed level is valid, or an error
    ' message string explaining why it is invalid.  Enforces:
    '  1. Hierarchy ordering  -- a group's level must be strictly deeper
    '     (higher enum value) than every ancestor and strictly shallower
    '     (lower enum value) than every descendant that already has a level.
    '  2. Unassigned levels skip both checks.
    ' ---------------------------------------------------------------
    Public Function ValidateIsa95Level(proposedLevel As Isa95Level) As String
        Try
            ' Unassigned is always valid
            If proposedLevel = Isa95Level.Unassigned Then Return Nothing

            ' ----- Check ancestors -----
            ' Walk up the parent chain; each ancestor that already has a level
            ' must have a strictly shallower level than the proposed one.
            Dim ancestor As ClassGroup = m_Parent
            ' The path is built by prepending. For a parent 'Line' under 'Area' under the root, a
            ' violation at Line names 'Line', and a violation found one step up at Area names
            ' 'Area.Line'.
            Dim ancestorPath As String = ""
            Do While ancestor IsNot Nothing
                ' The root is skipped: its level is neither compared nor added to the path, so a
                ' level set on the root never constrains its descendants.
                If ancestor.Parent IsNot Nothing Then
                    ' Build display path
                    If ancestorPath = "" Then
                        ancestorPath = ancestor.Name
                    Else
                        ancestorPath = ancestor.Name & "." & ancestorPath
                    End If

                    If ancestor.Isa95Level <> Isa95Level.Unassigned Then
                        ' Equal levels fail here as well as shallower ones. For example, an
                        ' ancestor already at the same level as the proposed one rejects it, since
                        ' a child must be strictly deeper.
                        If proposedLevel <= ancestor.Isa95Level Then
                            Return $"Invalid ISA-95 hierarchy: Cannot set level '{proposedLevel.ToString}' because ancestor group '{ancestorPath}' is already set to '{ancestor.Isa95Level.ToString}'. Child groups must have a deeper hierarchy level than their ancestors."
                        End If
                    End If
                End If
                ancestor = ancestor.Parent
            Loop

            ' ----- Check descendants -----
            ' Walk all descendant groups; each descendant that already has a
            ' level must have a strictly deeper level than the proposed one.
            Dim violation As String = ValidateIsa95LevelAgainstDescendants(Me, proposedLevel)
            ' Ancestors are checked before descendants, so when both would fail, the message names
            ' the ancestor.
            If violation IsNot Nothing Then Return violation

            Return Nothing

        Catch ex As Exception
            ' An exception becomes a message rather than Nothing, so a check that failed to run
            ' still counts as invalid and SetIsa95LevelWithValidation throws.
            If m_LogErrors = True Then LogError("ClassGroup: ValidateIsa95Level: Exception: " & ex.Message)
            Return "Error validating ISA-95 level: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Depth-first walk of the subtree below parentGroup: each child is checked before its own
    ''' children, and the walk stops at the first assigned child that is not strictly deeper than
    ''' proposedLevel. Unassigned children are passed over but still recursed into, so an assigned
    ''' group below an unassigned one is checked too. The message gives only the offending group's
    ''' short name.
    ''' </summary>
    Private Function ValidateIsa95LevelAgainstDescendants(parentGroup As ClassGroup, proposedLevel As Isa95Level) As String
        Try
            Dim childGroups() As ClassGroup = parentGroup.GetGroups()
            Dim sChildGroup As ClassGroup
            For Each sChildGroup In childGroups
                If sChildGroup.Isa95Level <> Isa95Level.Unassigned Then
                    If sChildGroup.Isa95Level <= proposedLevel Then
                        Return $"Invalid ISA-95 hierarchy: Cannot set level '{proposedLevel.ToString}' because descendant group '{sChildGroup.Name}' is set to '{sChildGroup.Isa95Level.ToString}'. Parent groups must have a higher hierarchy level than their descendants."
                    End If
                End If
                ' Recurse into this child's descendants
                Dim childViolation As String = ValidateIsa95LevelAgainstDescendants(sChildGroup, proposedLevel)
                If childViolation IsNot Nothing Then Return childViolation
            Next
            Return Nothing
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: ValidateIsa95LevelAgainstDescendants: Exception: " & ex.Message)
            Return "Error validating ISA-95 hierarchy against descendants: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sets the ISA-95 level with validation.  Throws ArgumentException if the
    ''' proposed level violates hierarchy ordering.
    ''' </summary>
    Public Sub SetIsa95LevelWithValidation(value As Isa95Level)
        ' Validation runs against the tree as it stands now, and the field is assigned only if no
        ' message came back.
        Dim errorMessage As String = ValidateIsa95Level(value)
        If errorMessage IsNot Nothing Then
            Throw New ArgumentException(errorMessage, NameOf(value))
        End If
        m_Isa95Level = value
    End Sub

    ''' <summary>
    ''' The setter assigns without any ordering check. Only SetIsa95LevelWithValidation enforces the
    ''' hierarchy, and both deserialization paths also write the field directly.
    ''' </summary>
    Public Property Isa95Level() As Isa95Level
        Get
            Return m_Isa95Level
        End Get
        Set(value As Isa95Level)
            m_Isa95Level = value
        End Set
    End Property
    Public Property Isa95WorkCenterType() As Nullable(Of Isa95WorkCenterType)
        Get
            Return m_Isa95WorkCenterType
        End Get
        Set(value As Nullable(Of Isa95WorkCenterType))
            m_Isa95WorkCenterType = value
        End Set
    End Property
    Public Property Isa95WorkUnitType() As Nullable(Of Isa95WorkUnitType)
        Get
            Return m_Isa95WorkUnitType
        End Get
        Set(value As Nullable(Of Isa95WorkUnitType))
            m_Isa95WorkUnitType = value
        End Set
    End Property
    Public Property ExportNameOverride() As String
        Get
            Return m_ExportNameOverride
        End Get
        Set(value As String)
            m_ExportNameOverride = value
        End Set
    End Property
    Public Property SiteId() As String
        Get
            Return m_SiteId
        End Get
        Set(value As String)
            m_SiteId = value
        End Set
    End Property
    Public Property WorkUnitId() As String
        Get
            Return m_WorkUnitId
        End Get
        Set(value As String)
            m_WorkUnitId = value
        End Set
    End Property
    Public Property EquipmentModuleId() As String
        Get
            Return m_EquipmentModuleId
        End Get
        Set(value As String)
            m_EquipmentModuleId = value
        End Set
    End Property
    Public Property ControlModuleId() As String
        Get
            Return m_ControlModuleId
        End Get
        Set(value As String)
            m_ControlModuleId = value
        End Set
    End Property

    ''' <summary>
    ''' The count comes from the shared tag store for this group's base name, which for the root is
    ''' "".
    ''' </summary>
    Friend Function NumberOfTags() As Integer
        NumberOfTags = Tags_GetNumberOfTagsInGroup(GetBaseName)
    End Function

    ''' <summary>
    ''' Adds localTag to the shared store under this group's full name and returns True on success.
    ''' It returns False for a null or unnamed tag, a name already in use, a reached tag limit or
    ''' any exception. Step1 records how far the method got, so the log line for an exception shows
    ''' the step that failed. Once the store holds the tag, the method hands it any pending client
    ''' items, registers its name for MQTT and refreshes the value for Value and file sources.
    ''' </summary>
    Public Function AddTag(ByRef localTag As ClassTag) As Boolean
        Try
            Dim Step1 As Integer = 0
            If localTag Is Nothing Then Return False
            If localTag.Name = "" Then Return False
            ' The result is preset to True, so every later exit that does not set False reports
            ' success.
            AddTag = True
            Try
                Step1 = 1
                Dim FullTagName As String
                ' Example: tag 'Temp' added to group 'Line' under 'Area' under the root gets
                ' 'Area.Line.Temp'; added to the root it stays 'Temp'.
                If m_Parent Is Nothing Then
                    FullTagName = localTag.Name
                Else
                    FullTagName = GetBaseName() & "." & localTag.Name
                End If
                Step1 = 2
                If Tags_TagExists(FullTagName) = False Then
                    Step1 = 3
                    ' The limit applies only at runtime, only with a positive
                    ' RestrictedNumberOfTags and only outside the license hub; a limit of 0 means
                    ' no cap.
                    If (RestrictedNumberOfTags > 0) And m_InRuntime Then
                        Step1 = 4
                        If RunningUnderLicenseHub = False Then
                            ' Example: with a limit of 100 and 100 tags already counted, the add
                            ' is refused. The warning is logged only on the first refusal, because
                            ' RestrictedNumberOfTagsExceeded stays True until a removal brings the
                            ' count back under the limit.
                            If GetTagCount() >= RestrictedNumberOfTags Then
                                Step1 = 5
                                If RestrictedNumberOfTagsExceeded = False Then
                                    Step1 = 6
                                    If m_LogErrors = True Then LogError("Restricted Number of Tags Exceeded when adding a tag. Allowed Tags: " & RestrictedNumberOfTags.ToString & " Tags Used: " & GetTagCount().ToString)
                                    RestrictedNumberOfTagsExceeded = True
                                End If
                                Return False
                            End If
                        End If
                    End If
                    Step1 = 7
                    ' The tag is stored before the client-item, MQTT and refresh steps, so an
                    ' exception after this point leaves it in the store while AddTag reports
                    ' False.
                    Tags_AddTag(FullTagName, localTag)
                    Step1 = 8
                    '
                    ' -- Retro-fix: Check if any previous RemoveClientItems calls were made --
                    ' -- for items belonging to this tag.  If so, remove them now.           --
                    '
                    Dim pendingRemovals As HashSet(Of String) = Nothing
                    '
                    ' Compute the full OPC path for this tag (parent-names + tag name)
                    '
                    Step1 = 9
                    ' Rebuilds the dotted path from the ancestor names, leaving out the root and
                    ' any ancestor whose name is empty; when this group and its ancestors all have
                    ' names, it equals FullTagName.
                    Dim groupPathForOPC As String
                    If m_Parent Is Nothing Then
                        groupPathForOPC = ""
                    Else
                        groupPathForOPC = m_Name
                    End If
                    Step1 = 10
                    Dim sGroupName As String = m_Name
                    Step1 = 11
                    Dim sGroup As ClassGroup = m_Parent
                    Step1 = 12
                    Do Until sGroup Is Nothing
                        sGroupName = sGroup.Name
                        If sGroup.Parent IsNot Nothing Then
                            If sGroupName <> "" Then
                                groupPathForOPC = sGroupName & "." & groupPathForOPC
                            End If
                        End If
                        sGroup = sGroup.Parent
                    Loop
                    Step1 = 13
                    Dim fullTagPathOPC As String
                    If groupPathForOPC = "" Then
                        fullTagPathOPC = localTag.Name
                    Else
                        fullTagPathOPC = groupPathForOPC & "." & localTag.Name
                    End If
                    Step1 = 14
                    ' AllPreviousClientTags is shared, so the lookup by the full path is done
                    ' under its own lock.
                    SyncLock AllPreviousClientTags
                        If AllPreviousClientTags.ContainsKey(fullTagPathOPC) Then
                            pendingRemovals = CType(AllPreviousClientTags(fullTagPathOPC), HashSet(Of String))
                        End If
                    End SyncLock
                    Step1 = 15
                    ' The stored set is copied into an array sized from its count before being
                    ' handed to the new tag's AddClientItems.
                    If pendingRemovals IsNot Nothing Then
                        Dim removalArray(pendingRemovals.Count - 1) As String
                        pendingRemovals.CopyTo(removalArray, 0)
                        localTag.AddClientItems(removalArray)
                    End If
                    '
                    '
                    ' Add the AHDA Tag full tag path to the MQTT broker tags in case we need to stream it
                    '
                    OASMQTT.AddMQTTBrokerTags(New String() {FullTagName})
                    '
                    Step1 = 16
                    ' Tags with any other ParameterSource are added without an immediate refresh.
                    If (localTag.Value.ParameterSource = ClassParameter.ParameterSourceType.Value) Or (localTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileBinary) Or (localTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileText) Or (localTag.Value.ParameterSource = ClassParameter.ParameterSourceType.FileXML) Then 'Just made new tag or tag changed to a Value
                        Step1 = 17
                        localTag.Value.RefreshValue(False, False, False, "") 'Will load file value if necessary
                    End If
                    Step1 = 18
                Else
                    Step1 = 19
                    ' A duplicate name is logged and rejected, and the existing tag is left
                    ' untouched.
                    If m_LogErrors = True Then LogError("ClassGroup: AddTag: Tag Already Exists: Name: " & FullTagName)
                    Return False
                End If
            Catch ex As Exception
                ' Inner failures log the step reached; the outer Catch handles failures outside
                ' this block, such as reading localTag.Name at the start.
                If m_LogErrors = True Then LogError("ClassGroup: AddTag: Name: " & localTag.Name & " Step: " & Step1.ToString & " Exception: " & ex.Message)
                AddTag = False
            End Try
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: AddTag: Main Exception: " & ex.Message)
            AddTag = False
        End Try
    End Function

    ''' <summary>
    ''' Removes one tag, given by its short name, from the shared store. It returns True when the
    ''' tag is removed, and False for an empty name, an unknown name or an exception. With
    ''' InRuntime, the tag's alarm limits are switched off and its value marked bad first, so the
    ''' removed tag object no longer raises alarms and carries bad quality.
    ''' </summary>
    Public Function RemoveTag(ByVal TagName As String, InRuntime As Boolean) As Boolean
        Try
            If TagName = "" Then Return False
            RemoveTag = True
            Try
                Dim FullTagName As String
                If m_Parent Is Nothing Then
                    FullTagName = TagName
                Else
                    FullTagName = GetBaseName() & "." & TagName
                End If
                ' An unknown name returns False without a log entry, unlike RemoveTags, which logs
                ' it.
                If Tags_TagExists(FullTagName) = False Then Return False
                Dim localTag As ClassTag = Tags_GetTag(FullTagName)

                If InRuntime Then
                    If localTag.IsDigitalAlarmLimit Then localTag.DigitalAlarmLimit.AlarmEnable = False
                    If localTag.IsHighAlarmLimit Then localTag.HighAlarmLimit.AlarmEnable = False
                    If localTag.IsHighHighAlarmLimit Then localTag.HighHighAlarmLimit.AlarmEnable = False
                    If localTag.IsLowAlarmLimit Then localTag.LowAlarmLimit.AlarmEnable = False
                    If localTag.IsLowLowAlarmLimit Then localTag.LowLowAlarmLimit.AlarmEnable = False
                    If localTag.IsROCAlarmLimit Then localTag.ROCAlarmLimit.AlarmEnable = False
                    localTag.SetAsBadValue()
                End If
                Tags_RemoveTag(FullTagName) 'Remove Tag From List
                ' Clears the over-limit flag once the count drops under the limit, or at once when
                ' there is no limit, so a later AddTag that hits the limit logs its warning again.
                ' RemoveTags, RemoveGroup and RemoveGroups repeat this step.
                If RestrictedNumberOfTagsExceeded Then
                    If RestrictedNumberOfTags = 0 Then
                        RestrictedNumberOfTagsExceeded = False
                    Else
                        If GetTagCount() < RestrictedNumberOfTags Then RestrictedNumberOfTagsExceeded = False
                    End If
                End If
            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassGroup: RemoveTag: TagName: " & TagName & " InRuntime: " & InRuntime.ToString & " Exception: " & ex.Message)
                RemoveTag = False
            End Try
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: RemoveTag: Main Exception: " & ex.Message)
            RemoveTag = False
        End Try
    End Function

    ''' <summary>
    ''' Batch removal in which each name is handled on its own: a missing name or a failing tag sets
    ''' the result to False, but the loop goes on with the rest. An empty array returns False.
    ''' Unlike RemoveTag, the bad-quality shutdown below runs without any runtime flag.
    ''' </summary>
    Public Function RemoveTags(ByVal TagNames() As String) As Boolean
        Try
            RemoveTags = True
            Dim TimeStamp As Date
            ' One timestamp, UTC or local according to TimeStampIsUTC, is taken up front and
            ' shared by every ProcessAlarms call in the batch.
            If TimeStampIsUTC Then
                TimeStamp = Date.UtcNow
            Else
                TimeStamp = Date.Now
            End If
            If TagNames.GetLength(0) < 1 Then Return False
            RemoveTags = True
            Dim localTagFound As ClassTag
            Dim sTagName As String
            For Each sTagName In TagNames
                Dim FullTagName As String
                If m_Parent Is Nothing Then
                    FullTagName = sTagName
                Else
                    FullTagName = GetBaseName() & "." & sTagName
                End If
                If Tags_TagExists(FullTagName) = False Then
                    If m_LogErrors = True Then LogError("ClassGroup: RemoveTags: Tag Does not exist: Tag: " & sTagName)
                    RemoveTags = False
                Else
                    Try
                        localTagFound = Tags_GetTag(FullTagName)
                        ' Each alarm limit the tag has is disabled, forced to a Value source and
                        ' given bad quality, and the main value gets the same treatment. The
                        ' refresh, client update and alarm pass below then publish that
                        ' bad-quality state before the tag leaves the store.
                        If localTagFound.IsDigitalAlarmLimit Then
                            localTagFound.DigitalAlarmLimit.AlarmEnable = False
                            localTagFound.DigitalAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Value
                            localTagFound.DigitalAlarmLimit.Quality = False
                        End If
                        If localTagFound.IsHighAlarmLimit Then
                            localTagFound.HighAlarmLimit.AlarmEnable = False
                            localTagFound.HighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Value
                            localTagFound.HighAlarmLimit.Quality = False
                        End If
                        If localTagFound.IsHighHighAlarmLimit Then
                            localTagFound.HighHighAlarmLimit.AlarmEnable = False
                            localTagFound.HighHighAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Value
                            localTagFound.HighHighAlarmLimit.Quality = False
                        End If
                        If localTagFound.IsLowAlarmLimit Then
                            localTagFound.LowAlarmLimit.AlarmEnable = False
                            localTagFound.LowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Value
                            localTagFound.LowAlarmLimit.Quality = False
                        End If
                        If localTagFound.IsLowLowAlarmLimit Then
                            localTagFound.LowLowAlarmLimit.AlarmEnable = False
                            localTagFound.LowLowAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Value
                            localTagFound.LowLowAlarmLimit.Quality = False
                        End If
                        If localTagFound.IsROCAlarmLimit Then
                            localTagFound.ROCAlarmLimit.AlarmEnable = False
                            localTagFound.ROCAlarmLimit.ParameterSource = ClassParameter.ParameterSourceType.Value
                            localTagFound.ROCAlarmLimit.Quality = False
                        End If
                        localTagFound.Value.ParameterSource = ClassParameter.ParameterSourceType.Value
                        localTagFound.Value.Quality = False
                        ' The order is: refresh values, refresh client items, process alarms, and
                        ' only then remove the tag from the store.
                        localTagFound.RefreshValues(False, False, False, "")
                        localTagFound.RefreshAllClientItems()
                        localTagFound.ProcessAlarms(TimeStamp, "", False)
                        Tags_RemoveTag(FullTagName) 'Remove Tag From List
                        If RestrictedNumberOfTagsExceeded Then
                            If RestrictedNumberOfTags = 0 Then
                                RestrictedNumberOfTagsExceeded = False
                            Else
                                If GetTagCount() < RestrictedNumberOfTags Then RestrictedNumberOfTagsExceeded = False
                            End If
                        End If
                    Catch ex As Exception
                        If m_LogErrors = True Then LogError("ClassGroup: RemoveTags: Exception: " & ex.Message)
                        RemoveTags = False
                    End Try
                End If
            Next
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: RemoveTags: Main Exception: " & ex.Message)
            RemoveTags = False
        End Try
    End Function

    ''' <summary>
    ''' An empty name gives Nothing without a lookup; otherwise the short name is turned into the
    ''' full name and passed to Tags_GetTag.
    ''' </summary>
    Public Function GetTag(localName As String) As ClassTag
        If localName = "" Then Return Nothing
        Dim FullTagName As String
        If m_Parent Is Nothing Then
            FullTagName = localName
        Else
            FullTagName = GetBaseName() & "." & localName
        End If
        GetTag = Tags_GetTag(FullTagName)
    End Function

    Public Function GetTags() As ClassTag()
        '
        ' Returns all tags in the the group (of course). Also sorts them and returns them in
        ' a sorted array
        '
        GetTags = Tags_GetTags("", "", GetBaseName(), False, False, False)
    End Function

    ''' <summary>
    ''' Breadth-first list of this group followed by every descendant, level by level. GroupsList
    ''' holds the level being scanned. For Each keeps walking the array it started with while ReDim
    ''' Preserve builds a new one, and Count restarts at 0 on each pass, so the next pass scans only
    ''' the children just found. The loop ends when a pass finds none. With SortGroups, children
    ''' come sorted and filtered by browse security through GetSortedGroupNames; otherwise GetGroups
    ''' returns every child in dictionary order.
    ''' </summary>
    Private Function GetAllGroupsIncludingThisOne(SecUserName As String, SecPasswordEncrypted As String, SortGroups As Boolean, localMasterOverride As Boolean) As ClassGroup()
        '
        ' Internal function to get all subgroups recursively
        '
        Dim GroupsListFound As New List(Of ClassGroup)
        ' m_LastIndexInGetTrendPointGroupNames receives progress markers throughout the
        ' trend-point methods, here in the 2000 range.
        m_LastIndexInGetTrendPointGroupNames = 2000
        Dim localGroup As ClassGroup
        Dim Count As Integer = 1
        Dim GroupsList(0) As ClassGroup
        GroupsList(0) = Me
        GroupsListFound.Add(Me)
        m_LastIndexInGetTrendPointGroupNames = 2001
        Do While Count > 0
            Count = 0
            Dim sLocalGroup As ClassGroup
            Dim GroupName As String
            For Each sLocalGroup In GroupsList
                m_LastIndexInGetTrendPointGroupNames = 2002
                If SortGroups = True Then
                    ' GetAllGroupNames is False, so only direct children come back, and
                    ' localMasterOverride is passed as the security override.
                    Dim GroupNames() As String = sLocalGroup.GetSortedGroupNames(SecUserName, SecPasswordEncrypted, localMasterOverride, False)
                    m_LastIndexInGetTrendPointGroupNames = 2003
                    For Each GroupName In GroupNames
                        localGroup = sLocalGroup.GetGroup(GroupName)
                        If localGroup IsNot Nothing Then
                            GroupsListFound.Add(localGroup)
                            Count = Count + 1
                            ReDim Preserve GroupsList(Count - 1)
                            GroupsList(Count - 1) = localGroup
                        End If
                    Next
                Else
                    Dim sLocalGroups() As ClassGroup = sLocalGroup.GetGroups()
                    For Each localGroup In sLocalGroups
                        If localGroup IsNot Nothing Then
                            GroupsListFound.Add(localGroup)
                            Count = Count + 1
                            ReDim Preserve GroupsList(Count - 1)
                            GroupsList(Count - 1) = localGroup
                        End If
                    Next
                End If
            Next
        Loop
        GetAllGroupsIncludingThisOne = GroupsListFound.ToArray
    End Function

    ''' <summary>
    ''' Uses the same level-by-level walk as GetAllGroupsIncludingThisOne, without security or
    ''' sorting. It returns the base name of every descendant, not of this group. Example: called on
    ''' a root holding 'Area', which holds 'Line', it gives 'Area' and then 'Area.Line'.
    ''' </summary>
    Friend Function GetAllSubGroupNames() As String()
        '
        ' We want to get a list of all the groups recursively, so start with the current group and
        ' keep adding groups we find
        '
        Dim GroupsListFound As New List(Of ClassGroup)
        Dim Count As Integer
        Dim GroupsList() As ClassGroup   'List of groups we are searching
        Dim NewList As New List(Of String)
        Count = 1
        ReDim GroupsList(0)
        GroupsList(0) = Me
        GroupsListFound.Add(Me)
        Do While Count > 0
            '
            ' Loop through Groups List (first time will be just this group) looking for 
            ' sub groups. Add any we find to the list.
            '
            Count = 0
            Dim sLocalGroup As ClassGroup
            For Each sLocalGroup In GroupsList
                '
                ' Now Search for group
                '
                Dim localGroup As ClassGroup
                Dim sLocalGroups() As ClassGroup = sLocalGroup.GetGroups()
                For Each localGroup In sLocalGroups
                    If localGroup IsNot Nothing Then
                        GroupsListFound.Add(localGroup)
                        Count = Count + 1
                        ReDim Preserve GroupsList(Count - 1)
                        GroupsList(Count - 1) = localGroup
                        NewList.Add(localGroup.GetBaseName)
                    End If
                Next
            Next
        Loop
        GetAllSubGroupNames = NewList.ToArray
    End Function

    ''' <summary>
    ''' Example: for 'Line' under 'Area' under the root this returns 'Area.Line', for 'Area' it
    ''' returns 'Area', and for the root it returns "". A group with an empty own name also gets "",
    ''' whatever its ancestors are called.
    ''' </summary>
    Private Function GetBaseName() As String
        '
        ' Returns the name of the group, including all parent group names but excluding the root group name
        '
        If m_Parent Is Nothing Then
            GetBaseName = ""
            Exit Function
        End If
        Dim Name As String = ""
        If m_Name <> "" Then
            Name = m_Name
            Dim PGroup As ClassGroup = m_Parent
            Do Until PGroup Is Nothing
                If PGroup.Parent IsNot Nothing Then
                    Name = PGroup.Name & "." & Name
                    PGroup = PGroup.Parent
                Else
                    PGroup = Nothing
                End If
            Loop
        End If
        GetBaseName = Name
    End Function

    ''' <summary>
    ''' Gives the dotted name that GetBaseName would give for localGroup, worked out from outside
    ''' it. The trend-point methods use it to prefix names gathered from other groups.
    ''' </summary>
    Private Function GetReferenceName(ByRef localGroup As ClassGroup) As String
        '
        ' Get the dependent group names
        '
        Dim ReferencingGroupName As String
        Dim Name As String = ""
        If localGroup.Parent Is Nothing Then Return ""
        If localGroup.Name <> "" Then   'Only add on base group
            Name = localGroup.Name
            Dim PGroup As ClassGroup = localGroup.Parent
            Do Until PGroup Is Nothing
                If PGroup.Parent IsNot Nothing Then
                    Name = PGroup.Name & "." & Name
                    PGroup = PGroup.Parent
                Else
                    PGroup = Nothing
                End If
            Loop
        End If
        ReferencingGroupName = Name
        Return ReferencingGroupName
    End Function

    ''' <summary>
    ''' The short-name flag passed on is the inverse of localGetAllTagNames, so subgroup-inclusive
    ''' listings keep full names and single-group listings are shortened. The credentials and the
    ''' override are passed through to Tags_GetTagNames.
    ''' </summary>
    Public Function GetSortedTagNames(SecUserName As String, SecPasswordEncrypted As String, localGetAllTagNames As Boolean, OverrideSecurityCheck As Boolean) As String()
        '
        ' GetStoredTagNames gets all current tagnames in a group. Includes subgroups if GetAllTagNames = ON
        '
        Try
            Dim GroupBaseName As String = GetBaseName()
            Dim OnlyShowShortTagNames As Boolean
            If localGetAllTagNames = True Then
                OnlyShowShortTagNames = False
            Else
                OnlyShowShortTagNames = True
            End If
            GetSortedTagNames = Tags_GetTagNames(SecUserName, SecPasswordEncrypted, GroupBaseName, localGetAllTagNames, OnlyShowShortTagNames, OverrideSecurityCheck)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetSortedTagNames: Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Looks up this group's tag names as full names, then reads each tag's data type, trend flag,
    ''' alarm-limit flags and range from m_Tags under its lock. With UseProtoBuf it returns a
    ''' Tags_And_Properties message whose Result is 'Success' or 'Error'. Otherwise it returns a
    ''' flat Object array with 11 entries per tag in a fixed order, so 3 tags give 33 entries and a
    ''' reader must step by 11. Names missing from m_Tags are skipped.
    ''' </summary>
    Public Function GetSortedTagNamesAndProperties(SecUserName As String, SecPasswordEncrypted As String, localGetAllTagNames As Boolean,
                                                   Version As Integer, OverrideSecurityCheck As Boolean, UseProtoBuf As Boolean, localMasterOverride As Boolean) As Object
        Try

            Dim ResultsString As System.Text.StringBuilder = New System.Text.StringBuilder
            Dim TagPropsList As New List(Of Object)
            Dim TagNamesList As New List(Of Object)
            '
            ' ProtoBuf
            '
            Dim TagNamesAndPropListProtoBuff As New List(Of BrilaRel.Tag_And_Properties)
            '
            If OverrideSecurityCheck Or (SecurityEnableAll And Securities.Ready) Then
            End If
            '
            ' Get the list of tag names
            '
            Dim BaseName As String = GetBaseName()
            ' The short-name flag is False here, so the names come back as full names that work as
            ' m_Tags keys; shortening happens per tag below.
            Dim TagNames() As String = Tags_GetTagNames(SecUserName, SecPasswordEncrypted, BaseName, localGetAllTagNames, False, OverrideSecurityCheck)
            '
            ' We have the list of tags, now get the requested properties
            '
            If OASLogs.m_LogTransactionsOPCUA Then
                ResultsString.AppendLine("GetSortedTagNamesAndProperties:")
                If TagNames IsNot Nothing Then
                    ResultsString.Append(" Number of Tag Names:")
                    ResultsString.AppendLine(TagNames.GetLength(0).ToString)
                Else
                    ResultsString.AppendLine(" List of tags was null")
                End If
            End If
            '
            '
            '
            SyncLock m_Tags

                For Each ShortTagName As String In TagNames

                    If OASLogs.m_LogTransactionsOPCUA Then
                        ResultsString.Append(" Tag to check for: ")
                        ResultsString.AppendLine(ShortTagName)
                    End If
                    If m_Tags.ContainsKey(ShortTagName) Then
                        If OASLogs.m_LogTransactionsOPCUA Then
                            ResultsString.AppendLine(" Tag Exists")
                        End If
                        Dim sTag As ClassTag = CType(m_Tags(ShortTagName), ClassTag)
                        ' Example: 'Area.Line.Temp' becomes 'Temp', and a name with no dot is kept
                        ' whole.
                        If localGetAllTagNames = False Then
                            '
                            ' Just get the short name
                            '
                            Dim LastPeriod As Integer = ShortTagName.LastIndexOf(".")
                            If LastPeriod > -1 Then
                                ShortTagName = ShortTagName.Substring(LastPeriod + 1)
                            End If
                        Else
                            '
                            ' Get the long name (already assigned)
                            '
                        End If
                        If UseProtoBuf = True Then
                            Dim ProtoTag As New BrilaRel.Tag_And_Properties
                            '
                            ProtoTag.TagName = ShortTagName
                            ProtoTag.DataType = sTag.Value.DataType.ToString
                            ProtoTag.IsTrendPoint = sTag.Value.IsTrendPoint
                            ProtoTag.IsHighHighAlarmLimit = sTag.IsHighHighAlarmLimit
                            ProtoTag.IsHighAlarmLimit = sTag.IsHighAlarmLimit
                            ProtoTag.IsLowAlarmLimit = sTag.IsLowAlarmLimit
                            ProtoTag.IsLowLowAlarmLimit = sTag.IsLowLowAlarmLimit
                            ProtoTag.IsDigitalAlarmLimit = sTag.IsDigitalAlarmLimit
                            ProtoTag.IsROCAlarmLimit = sTag.IsROCAlarmLimit
                            ProtoTag.HighRange = sTag.Value.HighRange
                            ProtoTag.LowRange = sTag.Value.LowRange
                            TagNamesAndPropListProtoBuff.Add(ProtoTag)
                        Else
                            TagPropsList.Add(ShortTagName)
                            TagPropsList.Add(sTag.Value.DataType.ToString)
                            TagPropsList.Add(sTag.Value.IsTrendPoint)
                            TagPropsList.Add(sTag.IsHighHighAlarmLimit)
                            TagPropsList.Add(sTag.IsHighAlarmLimit)
                            TagPropsList.Add(sTag.IsLowAlarmLimit)
                            TagPropsList.Add(sTag.IsLowLowAlarmLimit)
                            TagPropsList.Add(sTag.IsDigitalAlarmLimit)
                            TagPropsList.Add(sTag.IsROCAlarmLimit)
                            TagPropsList.Add(sTag.Value.HighRange)
                            TagPropsList.Add(sTag.Value.LowRange)
                        End If
                        If OASLogs.m_LogTransactionsOPCUA Then
                            ResultsString.Append(" Short Tag Name: ")
                            ResultsString.AppendLine(ShortTagName)
                        End If
                    Else
                        If OASLogs.m_LogTransactionsOPCUA Then ResultsString.AppendLine(" *** Tag does not exist ***")
                    End If
                Next
            End SyncLock
            ' Trace text is gathered only while OPC UA transaction logging is on, and it is
            ' written in one LogTransaction call here.
            If OASLogs.m_LogTransactionsOPCUA Then
                ResultsString.Append(" Number of Tags to return:")
                ResultsString.AppendLine(TagPropsList.Count.ToString)
                LogTransaction(ResultsString.ToString())
            End If
            ' Protobuf results are returned even when no tag matched; the plain path returns an
            ' empty Object array in that case.
            If UseProtoBuf = True Then
                GetSortedTagNamesAndProperties = New BrilaRel.Tags_And_Properties With {
                    .Result = "Success",
                    .TagsAndProps = TagNamesAndPropListProtoBuff.ToArray}
                Exit Function
            End If
            If TagPropsList.Count > 0 Then
                Return TagPropsList.ToArray
            Else
                Return Array.Empty(Of Object)
            End If
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetSortedTagNamesAndProperties: Exception: " & ex.Message)
            If UseProtoBuf = True Then
                Return New BrilaRel.Tags_And_Properties With {
                    .Result = "Error",
                    .ErrorString = "Exception: " & ex.Message}
            Else
                Return Array.Empty(Of Object)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists 'TagName.Parameter' strings for this group's tags, using each tag's Name.
    ''' BrowseValuesOnly gives one 'TagName.Value' per tag; otherwise each name from
    ''' GetParameterNames adds its own entry, so a tag with three parameters yields three strings.
    ''' </summary>
    Public Function GetTagAndParameterNames(BrowseValuesOnly As Boolean) As String()
        '
        ' GetTagAndParameterNames gets all current tagnames and parameter names
        '
        Try
            Dim AllTagNames As New List(Of Object)
            Dim localTag As ClassTag
            Dim ParamName As String
            Dim ReturnList() As ClassTag = Tags_GetTags("", "", GetBaseName(), False, False, True)
            If ReturnList.GetLength(0) > 0 Then
                For Each localTag In ReturnList
                    If BrowseValuesOnly = True Then
                        AllTagNames.Add(localTag.Name & ".Value")
                    Else
                        Dim ParamNames() As String = localTag.GetParameterNames
                        For Each ParamName In ParamNames
                            AllTagNames.Add(localTag.Name & "." & ParamName)
                        Next
                    End If
                Next
                ' The Object list is copied into a String array sized to its count.
                Dim TagNamesArray(AllTagNames.Count - 1) As String
                AllTagNames.CopyTo(TagNamesArray)
                Return TagNamesArray
            Else
                Return Array.Empty(Of String)
            End If
            '
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetTagAndParameterNames: Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Short names of this group's tags. Unlike GetSortedTagNames, no credentials are passed and
    ''' the override argument is True.
    ''' </summary>
    Public Function GetTagNames() As String()
        '
        ' GetTagNames gets all current shortened tagnames in a group
        '
        Try
            GetTagNames = Tags_GetTagNames("", "", GetBaseName(), False, True, True)
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetTagNames: Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try
    End Function
    ''' <summary>
    ''' Has two modes. Without localGetAllTagNames, it lists the short names of this group's tags
    ''' that have at least one trend parameter. With it, it walks this group and all descendants,
    ''' asks each group for its list in the first mode and prefixes every name with that group's
    ''' base name, so names are full from the root rather than relative to this group. The list is
    ''' sorted at the end in both modes; SortNames only changes the walk, sending it through the
    ''' security-filtered sorted path. Any exception returns Nothing.
    ''' </summary>
    Public Function GetTrendPointTagNames(SecUserName As String, SecPasswordEncrypted As String, localGetAllTagNames As Boolean, SortNames As Boolean, localMasterOverride As Boolean) As String()
        '
        ' GetTrendPointTagNames gets all of the TrendPoint flagged tagnames in a string array
        ' Sorting is done in the tag routine within each group.
        '
        Dim NamesListFromOtherGroups As New List(Of String)
        m_LastIndexInGetTrendPointGroupNames = 200
        Dim OriginalList As String() = Array.Empty(Of String)
        Try

            If localGetAllTagNames Then
                m_LastIndexInGetTrendPointGroupNames = 201
                Dim GroupList() As ClassGroup = GetAllGroupsIncludingThisOne(SecUserName, SecPasswordEncrypted, SortNames, localMasterOverride)
                m_LastIndexInGetTrendPointGroupNames = 202
                Dim sTagShortName As String
                Dim sGroup As ClassGroup
                For Each sGroup In GroupList
                    Dim RefName As String = GetReferenceName(sGroup)
                    m_LastIndexInGetTrendPointGroupNames = 203
                    Dim GroupTagNames() As String = sGroup.GetTrendPointTagNames(SecUserName, SecPasswordEncrypted, False, SortNames, localMasterOverride)
                    m_LastIndexInGetTrendPointGroupNames = 204
                    If GroupTagNames IsNot Nothing Then
                        For Each sTagShortName In GroupTagNames
                            If RefName = "" Then
                                NamesListFromOtherGroups.Add(sTagShortName)
                            Else
                                ' Example: trend tag 'Temp' in group 'Area.Line' is listed as
                                ' 'Area.Line.Temp', while tags in the root keep their bare name.
                                NamesListFromOtherGroups.Add(RefName & "." & sTagShortName)
                            End If
                        Next
                    End If
                Next
            Else
                m_LastIndexInGetTrendPointGroupNames = 300
                Dim Tags() As ClassTag = Tags_GetTags(SecUserName, SecPasswordEncrypted, GetBaseName, False, True, False)
                m_LastIndexInGetTrendPointGroupNames = 301
                Dim sTag As ClassTag
                For Each sTag In Tags
                    If sTag IsNot Nothing Then
                        m_LastIndexInGetTrendPointGroupNames = 302
                        If sTag.NumberOfTrendParameters > 0 Then
                            m_LastIndexInGetTrendPointGroupNames = 303
                            NamesListFromOtherGroups.Add(sTag.Name)
                        End If
                    End If
                Next
            End If
            m_LastIndexInGetTrendPointGroupNames = 304
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetTrendPointTagNames: Exception: " & ex.Message)
            m_LastIndexInGetTrendPointGroupNames = 305
            Return Nothing
        End Try
        If NamesListFromOtherGroups.Count > 0 Then
            m_LastIndexInGetTrendPointGroupNames = 306
            NamesListFromOtherGroups.Sort()
        End If
        m_LastIndexInGetTrendPointGroupNames = 307
        Return NamesListFromOtherGroups.ToArray
    End Function

    ''' <summary>
    ''' Returns a two-element array. Element 0 holds trend tag names: short in single-group mode,
    ''' prefixed with the group's base name in recursive mode. Element 1 holds one
    ''' 'ReferencePath.TagName.Parameter' string per trend parameter. In recursive mode the group
    ''' walk is unsorted and unfiltered, and neither list is sorted afterwards. An exception returns
    ''' Nothing, and a group whose call returns Nothing is skipped.
    ''' </summary>
    Public Function GetTrendPointTagNamesAndParameterList(SecUserName As String, SecPasswordEncrypted As String, localGetAllTagNames As Boolean, localMasterOverride As Boolean) As List(Of Object)()
        '
        ' GetTrendPointTagNamesAndParameterList returns two lists (arrays). The first is of the ShortTagNames of all tags with Trendpoint on.
        ' the second is of the parameters (RefName + tagName + Value) for all tags which have a parameter with Trendpoint on
        '
        Dim TrendTagNamesList As New List(Of Object)
        Dim TrendPointParamNamesList As New List(Of Object)
        Dim NamesListFromOtherGroups As String() = Array.Empty(Of String)
        Try
            If localGetAllTagNames = True Then
                Dim GroupList() As ClassGroup = GetAllGroupsIncludingThisOne(SecUserName, SecPasswordEncrypted, False, localMasterOverride)
                Dim sTagShortName As String
                Dim sGroup As ClassGroup
                For Each sGroup In GroupList
                    Dim RefName As String = GetReferenceName(sGroup)
                    Dim GroupTagNamesAndParams() As List(Of Object) = sGroup.GetTrendPointTagNamesAndParameterList(SecUserName, SecPasswordEncrypted, False, localMasterOverride)
                    If GroupTagNamesAndParams IsNot Nothing Then
                        For Each sTagShortName In GroupTagNamesAndParams(0)
                            If RefName = "" Then
                                TrendTagNamesList.Add(sTagShortName)
                            Else
                                TrendTagNamesList.Add(RefName & "." & sTagShortName)
                            End If
                        Next
                        ' The parameter strings already carry each tag's ReferencePath, so they
                        ' are copied without a prefix.
                        For Each sTagShortName In GroupTagNamesAndParams(1)
                            TrendPointParamNamesList.Add(sTagShortName)
                        Next
                    End If
                Next
            Else
                Dim Tags() As ClassTag = Tags_GetTags(SecUserName, SecPasswordEncrypted, GetBaseName, False, True, False)
                Dim sTag As ClassTag
                For Each sTag In Tags
                    If sTag IsNot Nothing Then
                        If sTag.NumberOfTrendParameters > 0 Then
                            TrendTagNamesList.Add(sTag.Name)
                            Dim ParamName As String
                            Dim ParamNames() As String = sTag.GetTrendPointParameterNames()
                            For Each ParamName In ParamNames
                                TrendPointParamNamesList.Add(sTag.ReferencePath & "." & sTag.Name & "." & ParamName)
                            Next
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetTrendPointTagNames: Exception: " & ex.Message)
            Return Nothing
        End Try
        Return {TrendTagNamesList, TrendPointParamNamesList}
    End Function

    ''' <summary>
    ''' The full name is built from GetBaseName, matching the key scheme GetTag uses. An unknown tag
    ''' gives Nothing, while an exception gives an empty array.
    ''' </summary>
    Public Function GetTrendPointParameterNames(TagName As String) As String()
        '
        ' GetTrendPointParameterNames gets all of the TrendPoint flagged parameter names in a string array for a specific tag
        '
        Try
            Dim FullTagName As String
            If GetBaseName() = "" Then
                FullTagName = TagName
            Else
                FullTagName = GetBaseName() & "." & TagName
            End If
            Dim localTag As ClassTag = Tags_GetTag(FullTagName)
            If localTag Is Nothing Then Return Nothing
            GetTrendPointParameterNames = localTag.GetTrendPointParameterNames
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetTrendPointParameterNames: Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try
    End Function


    'Methods for dealing with Groups

    Public Function CheckIfGroupExists(GroupNameToCheck As String) As Boolean
        SyncLock colGroups
            If colGroups.ContainsKey(GroupNameToCheck) Then
                Return True
            End If
        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' Creates the child with this group as its parent before taking the lock, then adds it only if
    ''' the name is free. A duplicate name returns False, and the new object is simply dropped.
    ''' </summary>
    Public Function AddGroup(localGroupName As String) As Boolean
        Try
            If localGroupName = "" Then Return False
            Dim localGroup As New ClassGroup(localGroupName, Me)
            Dim localReturn As Boolean = True
            Try
                SyncLock colGroups
                    If colGroups.ContainsKey(localGroupName) = False Then
                        colGroups.Add(localGroupName, localGroup)
                    Else
                        Return False
                    End If
                End SyncLock
            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassGroup: AddGroup: Group Already Exists: GroupName: " & localGroupName & " Exception: " & ex.Message)
                localReturn = False
            End Try
            Return localReturn
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: AddGroup: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes a direct child by short name. All tags under the child's full name are removed from
    ''' the store, the tag-limit flag is rechecked as in RemoveTag, and the child leaves the
    ''' dictionary last, all inside the colGroups lock.
    ''' </summary>
    Public Function RemoveGroup(ByVal GroupName As String) As Boolean
        Try
            If GroupName = "" Then Return False
            Dim localReturn As Boolean = True
            Try
                SyncLock colGroups
                    If colGroups.ContainsKey(GroupName) = False Then
                        '
                        ' No Such Group
                        '
                        If m_LogErrors = True Then LogError("ClassGroup: RemoveGroup: Group does not exist: GroupName: " & GroupName)
                        Return False
                    Else
                        '
                        ' Soft Delete
                        '
                        Dim FullGroupName As String = GetBaseName()
                        ' Example: removing 'Line' from 'Area' targets 'Area.Line'; removing it
                        ' from the root targets 'Line'.
                        If FullGroupName = "" Then
                            FullGroupName = GroupName
                        Else
                            FullGroupName = FullGroupName & "." & GroupName
                        End If
                        Tags_RemoveTags(FullGroupName, True)  'Remove all tags in this GroupName incl. subgrps
                        If RestrictedNumberOfTagsExceeded Then
                            If RestrictedNumberOfTags = 0 Then
                                RestrictedNumberOfTagsExceeded = False
                            Else
                                If GetTagCount() < RestrictedNumberOfTags Then RestrictedNumberOfTagsExceeded = False
                            End If
                        End If
                        colGroups.Remove(GroupName)
                    End If
                End SyncLock
            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassGroup: RemoveGroup: GroupName: " & GroupName & " Exception: " & ex.Message)
                localReturn = False
            End Try
            Return localReturn
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: RemoveGroup: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Batch form of RemoveGroup, holding one lock for the whole list. A missing or failing name
    ''' sets the result to False while the remaining names are still processed. An empty array
    ''' returns False.
    ''' </summary>
    Public Function RemoveGroups(ByVal GroupNames() As String) As Boolean
        '
        ' Removes a list of GroupNames
        '
        Try
            If GroupNames.GetLength(0) < 1 Then Return False
            Dim localReturn As Boolean = True
            SyncLock colGroups
                Dim sGroupName As String
                For Each sGroupName In GroupNames
                    If colGroups.ContainsKey(sGroupName) = False Then
                        '
                        ' No Such Group
                        '
                        If m_LogErrors = True Then LogError("ClassGroup: RemoveGroups: Group Does not Exist")
                        localReturn = False
                    Else
                        '
                        ' Soft Delete
                        '
                        Try
                            Dim FullGroupName As String = GetBaseName()
                            If FullGroupName = "" Then
                                FullGroupName = sGroupName
                            Else
                                FullGroupName = FullGroupName & "." & sGroupName
                            End If
                            Tags_RemoveTags(FullGroupName, True)  'Remove all tags in this GroupName incl. subgrps
                            If RestrictedNumberOfTagsExceeded Then
                                If RestrictedNumberOfTags = 0 Then
                                    RestrictedNumberOfTagsExceeded = False
                                Else
                                    If GetTagCount() < RestrictedNumberOfTags Then RestrictedNumberOfTagsExceeded = False
                                End If
                            End If
                            colGroups.Remove(sGroupName)
                        Catch ex As Exception
                            If m_LogErrors = True Then LogError("ClassGroup: RemoveGroups: Exception: " & ex.Message)
                            localReturn = False
                        End Try
                    End If
                Next
            End SyncLock
            Return localReturn
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: RemoveGroups: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown name; a found value is cast back from Object.
    ''' </summary>
    Public Function GetGroup(ByVal GroupName As String) As ClassGroup
        SyncLock colGroups
            Dim obj As Object = Nothing
            If colGroups.TryGetValue(GroupName, obj) Then
                Return CType(obj, ClassGroup)
            End If
        End SyncLock
        Return Nothing
    End Function
    '
    ' Returns all Groups in the Group as a collection of objects
    '
    Public Function GetGroups() As ClassGroup()
        ' The array is copied under the lock, so later changes to colGroups do not alter it. Its
        ' order follows dictionary enumeration, and a group with no children gives a zero-length
        ' array.
        Try
            SyncLock colGroups
                Dim localArray(colGroups.Count - 1) As ClassGroup
                colGroups.Values.CopyTo(localArray, 0)
                Return localArray
            End SyncLock
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetGroups: Exception: " & ex.Message)
            Return Array.Empty(Of ClassGroup)
        End Try
    End Function

    ''' <summary>
    ''' Returns subgroup names relative to this group, sorted. Security filtering applies unless
    ''' OverrideSecurityCheck is set or both SecurityEnableAll and Securities.Ready are True. When
    ''' filtering applies, a child whose full name fails CheckIfOKToBrowse is left out together with
    ''' its whole subtree. With GetAllGroupNames, each child's own sorted list is added with the
    ''' child's name as a prefix. Example: children 'B', which holds 'X', and 'A' give 'A', 'B' and
    ''' 'B.X'.
    ''' </summary>
    Public Function GetSortedGroupNames(SecUserName As String, SecPasswordEncrypted As String, OverrideSecurityCheck As Boolean, GetAllGroupNames As Boolean) As String()


        Try

            Dim NamesList As New List(Of Object)
            '
            ' First check if security is on and we should not return Groups the user does not have access to
            '
            Dim UseSecurity As Boolean = True
            If OverrideSecurityCheck Or (SecurityEnableAll And Securities.Ready) Then
                UseSecurity = False
            End If

            '
            ' Get Sorted list of Group Names
            '

            SyncLock colGroups
                If UseSecurity Then
                    Dim BaseName As String = GetBaseName()
                    For Each sGroupName As System.Collections.Generic.KeyValuePair(Of String, Object) In colGroups
                        Dim ReferenceName As String
                        If BaseName = "" Then
                            ReferenceName = sGroupName.Key
                        Else
                            ReferenceName = BaseName & "." & sGroupName.Key
                        End If
                        ' The check uses the full name from the root, e.g. 'Area.Line' for child
                        ' 'Line' of 'Area', while the list keeps the short key.
                        If Securities.CheckIfOKToBrowse(SecUserName, SecPasswordEncrypted, ReferenceName, OverrideSecurityCheck) = True Then
                            NamesList.Add(sGroupName.Key)
                            If GetAllGroupNames = True Then
                                Dim SubGroupsNames() As String = CType(sGroupName.Value, ClassGroup).GetSortedGroupNames(SecUserName, SecPasswordEncrypted, OverrideSecurityCheck, GetAllGroupNames)
                                For Each sGrp As String In SubGroupsNames
                                    NamesList.Add(sGroupName.Key & "." & sGrp)
                                Next
                            End If
                        End If
                    Next
                Else
                    For Each sGroupName As System.Collections.Generic.KeyValuePair(Of String, Object) In colGroups
                        NamesList.Add(sGroupName.Key)
                        If GetAllGroupNames = True Then
                            Dim SubGroupsNames() As String = CType(sGroupName.Value, ClassGroup).GetSortedGroupNames(SecUserName, SecPasswordEncrypted, OverrideSecurityCheck, GetAllGroupNames)
                            For Each sGrp As String In SubGroupsNames
                                NamesList.Add(sGroupName.Key & "." & sGrp)
                            Next
                        End If
                    Next
                End If
            End SyncLock

            If NamesList.Count > 0 Then
                ' Sorting happens after all prefixed subgroup names are added, so nested names end
                ' up in one ordered list with their parents.
                NamesList.Sort()
                Dim ArrayList(NamesList.Count - 1) As String
                NamesList.CopyTo(ArrayList)
                Return ArrayList
            End If
            Return Array.Empty(Of String)
            '
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetSortedGroupNames: Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Direct child names in dictionary order, unsorted. With no children the result is a
    ''' zero-length array, because the array is sized from Count before the loop.
    ''' </summary>
    Public Function GetGroupNames() As String()
        '
        ' GetGroupNames returns all the (short) names of the groups in this group
        '
        Try
            SyncLock colGroups
                Dim GroupNames(colGroups.Count - 1) As String
                Dim Count As Integer
                For Each sName As KeyValuePair(Of String, Object) In colGroups
                    GroupNames(Count) = sName.Key
                    Count += 1
                Next
                Return GroupNames
            End SyncLock
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetGroupNames: Exception: " & ex.Message)
            Return Array.Empty(Of String)
        End Try
    End Function

    ''' <summary>
    ''' Names of direct children whose subtree holds at least one trend tag, sorted. Unlike
    ''' GetGroupNames, it returns Nothing rather than an empty array when no child qualifies or on
    ''' an exception, so callers must check for Nothing.
    ''' </summary>
    Public Function GetTrendPointGroupNames() As String()
        '
        ' GetTrendPointGroupNames returns all the names of the groups in this group that have a trendpoint in it, or a subgroup.
        '
        m_LastIndexInGetTrendPointGroupNames = 1
        Dim NamesList As New List(Of Object)
        m_LastIndexInGetTrendPointGroupNames = 2
        Try
            '
            ' Get list of group names
            '
            m_LastIndexInGetTrendPointGroupNames = 3
            SyncLock colGroups
                m_LastIndexInGetTrendPointGroupNames = 4
                For Each sGroup As System.Collections.Generic.KeyValuePair(Of String, Object) In colGroups
                    Dim localGroup As ClassGroup = CType(sGroup.Value, ClassGroup)
                    If localGroup IsNot Nothing Then
                        m_LastIndexInGetTrendPointGroupNames = 5
                        ' HasATrendPoint runs while this group's colGroups lock is held, and it
                        ' takes each descendant's own lock in turn.
                        If localGroup.HasATrendPoint Then
                            NamesList.Add(localGroup.Name)
                            m_LastIndexInGetTrendPointGroupNames = 6
                        End If
                    End If
                Next
            End SyncLock
            If NamesList.Count < 1 Then
                Return Nothing
            End If
            m_LastIndexInGetTrendPointGroupNames = 7
            NamesList.Sort()
            m_LastIndexInGetTrendPointGroupNames = 8
            Dim ArrayList(NamesList.Count - 1) As String
            NamesList.CopyTo(ArrayList)
            m_LastIndexInGetTrendPointGroupNames = 9
            Return ArrayList
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetTrendPointGroupNames: Exception: " & ex.Message)
            m_LastIndexInGetTrendPointGroupNames = 10
            Return Nothing
        End Try
    End Function
    '
    ' Returns true if the group has a trend point in it or in any subgroup
    '
    Public Function HasATrendPoint() As Boolean
        ' Level-by-level search that stops at the first group, this one included, whose own tag
        ' list has a trend tag. It replaces the level array the same way
        ' GetAllGroupsIncludingThisOne does, gathering children through GetGroupNames and
        ' GetGroup. A Nothing result from GetTrendPointTagNames, which it returns on an exception,
        ' counts as having no trend tags.
        Try
            Dim GroupsList() As ClassGroup   'List of groups we are searching
            Dim Count As Integer = 1
            ReDim GroupsList(0)
            GroupsList(0) = Me
            While Count > 0
                '
                ' Loop through Groups List (first time will be just this group) looking for 
                ' sub groups. Add any we find to the list.
                '
                Count = 0
                Dim GroupName As String
                Dim sLocalGroup As ClassGroup
                For Each sLocalGroup In GroupsList
                    '
                    ' Has trend Point ?
                    '
                    Dim ReturnListTrendPoints As String() = sLocalGroup.GetTrendPointTagNames("", "", False, False, True)
                    If ReturnListTrendPoints IsNot Nothing Then
                        If ReturnListTrendPoints.GetLength(0) > 0 Then
                            Return True
                        End If
                    End If
                    '
                    ' Now look for sub groups
                    '
                    Dim GroupNames() As String = sLocalGroup.GetGroupNames
                    For Each GroupName In GroupNames
                        Dim localGroup As ClassGroup = sLocalGroup.GetGroup(GroupName)
                        If localGroup IsNot Nothing Then
                            Count = Count + 1
                            ReDim Preserve GroupsList(Count - 1)
                            GroupsList(Count - 1) = localGroup
                        End If
                    Next
                Next
            End While
            Return False
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: HasATrendPoint: Exception: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Passes this group's base name to Tags_RemoveTags with False as the second argument, where
    ''' RemoveGroup passes True, then drops every direct subgroup. On the root the base name is "".
    ''' </summary>
    Public Sub DeleteAllTags()
        Tags_RemoveTags(GetBaseName, False)  'Remove all tags in this GroupName incl. subgroups
        SyncLock colGroups
            colGroups.Clear()
        End SyncLock
    End Sub

    'Contructor for a group definition
    Public Sub New(GroupName As String, Optional ParentGroup As ClassGroup = Nothing)
        ' The parent is stored as given; the caller must still add the new group to the parent's
        ' colGroups, as AddGroup does.
        m_Name = GroupName
        m_Parent = ParentGroup
    End Sub

    'Serialization Interface Functions

    'Constructor that will be called upon deserialization
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Reads the binary record written by GetObjectData. Tags are parked in
        ' m_TagsLoadedFromOldSerialization rather than added to m_Tags, since this group's full
        ' name is unknown until the parent links it. Every failure is caught and logged, so a bad
        ' record yields a partly filled group instead of an exception.
        Try
            'Start at the top of the data file and read back in the 3 objects

            Try
                ' Version 2 here belongs to the binary format and is separate from the list
                ' format's version 4. A record without this key leaves the group unnamed and
                ' empty, because the Catch below logs the error and stops reading.
                Dim GroupVersion As Integer = info.GetInt32("GroupVersionNumber")
                ' Version 1 holds the name, the tags and the subgroups; version 2 adds the ISA-95
                ' fields read below.
                If GroupVersion >= 1 Then
                    m_Name = info.GetString("Name")
                    Dim TagCount As Integer = info.GetInt32("TagCount")
                    Dim Count As Integer
                    For Count = 1 To TagCount
                        Dim localTag As ClassTag
                        Try
                            ' Keys run from 'Tag1' to 'TagN', matching the counter in
                            ' GetObjectData. A tag that fails to load is logged and skipped, and
                            ' the loop continues.
                            localTag = CType(info.GetValue("Tag" & Count.ToString("0"), GetType(ClassTag)), ClassTag)
                            m_TagsLoadedFromOldSerialization.Add(localTag)
                        Catch ex As Exception
                            If m_LogErrors = True Then LogError("ClassGroup: Constructor from tag file: Error loading Tag: Exception: " & ex.Message)
                        End Try
                    Next
                    Dim GroupCount As Integer = info.GetInt32("GroupCount")
                    SyncLock colGroups
                        For Count = 1 To GroupCount
                            ' A subgroup that fails to load, or a duplicate group name, throws out
                            ' of this loop. The Catch below logs it, then drops the remaining
                            ' subgroups and the ISA-95 fields of this group.
                            Dim localGroup As ClassGroup = CType(info.GetValue("Group" & Count.ToString("0"), GetType(ClassGroup)), ClassGroup)
                            ' The child's parent is set only here, after its own constructor has
                            ' run, which is why the child cannot name its tags while it is being
                            ' built.
                            localGroup.m_Parent = Me
                            colGroups.Add(localGroup.Name, localGroup)
                        Next
                    End SyncLock
                End If
                If GroupVersion >= 2 Then
                    Try
                        ' A missing ISA-95 key throws into the bare Catch: that field and the ones
                        ' after it keep their defaults, while the fields already read keep their
                        ' values.
                        m_Isa95Level = CType(info.GetInt32("Isa95Level"), Isa95Level)
                        Dim wcInt As Integer = info.GetInt32("Isa95WorkCenterType")
                        If wcInt >= 0 Then m_Isa95WorkCenterType = CType(wcInt, Isa95WorkCenterType)
                        Dim wuInt As Integer = info.GetInt32("Isa95WorkUnitType")
                        If wuInt >= 0 Then m_Isa95WorkUnitType = CType(wuInt, Isa95WorkUnitType)
                        m_ExportNameOverride = info.GetString("ExportNameOverride")
                        m_SiteId = info.GetString("SiteId")
                        m_WorkUnitId = info.GetString("WorkUnitId")
                        m_EquipmentModuleId = info.GetString("EquipmentModuleId")
                        m_ControlModuleId = info.GetString("ControlModuleId")
                    Catch
                        'If the fields are not present in the serialized data, defaults are used
                    End Try
                End If

            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassGroup: New: Exception: " & ex.Message)
            End Try

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Second stage of binary loading, to run once the whole tree is built and the parents are
    ''' linked. Each parked tag is added to m_Tags under its full name unless that key already
    ''' exists. TagSetChanged runs once for each group that had parked tags, the parked list is
    ''' emptied, and every subgroup is then handled the same way, recursively. A second call finds
    ''' the lists empty and only recurses.
    ''' </summary>
    Friend Sub CheckForOldSerialization()
        Dim Tag As ClassTag
        Dim GroupBaseName As String
        Dim FullTagName As String

        GroupBaseName = GetBaseName()
        If GroupBaseName Is Nothing Then GroupBaseName = ""
        If m_TagsLoadedFromOldSerialization.Count > 0 Then
            SyncLock m_Tags
                For Each Tag In m_TagsLoadedFromOldSerialization
                    If GroupBaseName = "" Then
                        FullTagName = Tag.Name
                    Else
                        FullTagName = GroupBaseName & "." & Tag.Name
                    End If
                    If m_Tags.ContainsKey(FullTagName) = False Then 'Protect against double loading
                        m_Tags.Add(FullTagName, Tag)
                    End If
                Next
                TagSetChanged()
            End SyncLock
            m_TagsLoadedFromOldSerialization.Clear()
        End If
        For Each sGroup As ClassGroup In colGroups.Values
            sGroup.CheckForOldSerialization()
        Next
    End Sub


    ''' <summary>
    ''' Writes the binary record read by the ISerializable constructor: version 2, the name, this
    ''' group's direct tags as Tag1 to TagN followed by TagCount, the direct subgroups as Group1 to
    ''' GroupN followed by GroupCount, then the ISA-95 fields. Tags are picked from the flat shared
    ''' m_Tags by counting dots in their full names.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        '
        ' Update CheckLoaded when Serialization version changes
        '
        Try
            Dim GroupVersionNumber As Integer = 2
            info.AddValue("GroupVersionNumber", GroupVersionNumber)
            info.AddValue("Name", CType(Name, Object))
            '
            ' Store Tags
            '
            Dim TagCount As Integer = 0
            Dim localTag As ClassTag
            Dim BaseName As String = GetBaseName()
            Dim IsRoot As Boolean = False
            If m_Parent Is Nothing Then
                IsRoot = True
            End If
            SyncLock m_Tags
                For Each localKvp As KeyValuePair(Of String, Object) In m_Tags
                    Dim localFullName As String = localKvp.Key
                    Dim localIsDirectDescendant As Boolean = False
                    If IsRoot Then
                        ' A direct child of the Root has exactly 0 dots in its full name
                        ' (e.g. "TagName" has 0; "SubGroup.TagName" has 1)
                        If CountCharacter(localFullName, "."c) = 0 Then
                            localIsDirectDescendant = True
                        End If
                    Else
                        ' A direct child of this Group starts with BaseName + "." and the
                        ' full name has exactly one more dot than BaseName
                        If localFullName.StartsWith(BaseName & ".") Then
                            ' Example: with BaseName 'Area.Line', which has one dot,
                            ' 'Area.Line.Temp' with two dots is written here. 'Area.Line.Sub.Temp'
                            ' with three is left to subgroup Sub, and 'Area.LineX.Temp' fails the
                            ' prefix test.
                            If CountCharacter(localFullName, "."c) = CountCharacter(BaseName, "."c) + 1 Then
                                localIsDirectDescendant = True
                            End If
                        End If
                    End If
                    If localIsDirectDescendant Then
                        localTag = CType(localKvp.Value, ClassTag)
                        ' TagCount rises only for tags that are not Nothing, so the keys Tag1 to
                        ' TagN stay contiguous for the reader's counting loop.
                        If localTag IsNot Nothing Then
                            TagCount = TagCount + 1
                            info.AddValue("Tag" & TagCount.ToString("0"), CType(localTag, Object)) 'Need to convert to Object as there are 2 GetValue functions
                        End If
                    End If
                Next
            End SyncLock
            info.AddValue("TagCount", TagCount)
            '
            ' Store Groups
            '
            Dim GroupCount As Integer = 0
            Dim localgroup As ClassGroup
            SyncLock colGroups
                For Each sGroup As System.Collections.Generic.KeyValuePair(Of String, Object) In colGroups
                    localgroup = CType(sGroup.Value, ClassGroup)
                    ' The same holds for groups: GroupCount rises only for real entries, so Group1
                    ' to GroupN have no gaps.
                    If localgroup IsNot Nothing Then
                        GroupCount = GroupCount + 1
                        info.AddValue("Group" & GroupCount.ToString("0"), CType(localgroup, Object)) 'Need to convert to Object as there are 2 GetValue functions
                    End If
                Next
            End SyncLock
            info.AddValue("GroupCount", GroupCount)
            ' ISA-95 / Batch taxonomy (v2+)
            info.AddValue("Isa95Level", CInt(m_Isa95Level))
            ' An empty nullable type is written as -1, which the reader turns back into Nothing.
            info.AddValue("Isa95WorkCenterType", If(m_Isa95WorkCenterType.HasValue, CInt(m_Isa95WorkCenterType.Value), -1))
            info.AddValue("Isa95WorkUnitType", If(m_Isa95WorkUnitType.HasValue, CInt(m_Isa95WorkUnitType.Value), -1))
            info.AddValue("ExportNameOverride", CType(m_ExportNameOverride, Object))
            info.AddValue("SiteId", CType(m_SiteId, Object))
            info.AddValue("WorkUnitId", CType(m_WorkUnitId, Object))
            info.AddValue("EquipmentModuleId", CType(m_EquipmentModuleId, Object))
            info.AddValue("ControlModuleId", CType(m_ControlModuleId, Object))

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: GetObjectData: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reads one group record from ValuesArray. IndexWithinArray must point at the version number,
    ''' because the caller consumes the leading flag, and it ends just past the record. Versions 3
    ''' and up carry a size slot that is used at the end to jump past the whole record. Versions
    ''' below 2 carry tags inline and add them straight to m_Tags, and version 4 appends the ISA-95
    ''' fields. Subgroups are built recursively with this group as their parent.
    ''' </summary>
    Public Sub New(ValuesArray() As Object, ByRef IndexWithinArray As Integer, CurrentTime As DateTime, ByRef TheParentGroup As ClassGroup)

        Dim BytesIndex As Integer = -1   'This is not used. Was used in an early version
        Dim LastIndex As Integer

        Try
            If TheParentGroup IsNot Nothing Then
                m_Parent = TheParentGroup
            End If

            'Start at the top of the data file and read back in the 3 objects
            Try
                ' LastIndex marks the version slot. The size stored by GetDataToStore is counted
                ' from the flag one slot earlier, so LastIndex plus that size lands just past the
                ' record.
                LastIndex = IndexWithinArray
                Dim Count, GroupCount, GroupVersionNumber As Integer

                GroupVersionNumber = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                If GroupVersionNumber >= 3 Then
                    BytesIndex = CInt(ValuesArray(IndexWithinArray))
                    IndexWithinArray += 1
                End If
                m_Name = CStr(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1

                If GroupVersionNumber < 2 Then
                    Dim TagCount As Integer = CInt(ValuesArray(IndexWithinArray))
                    IndexWithinArray += 1
                    ' m_Parent was set above, so the base name is known for these inline tags,
                    ' unlike on the binary path.
                    Dim TagsGroupName As String = GetBaseName()
                    SyncLock m_Tags
                        For Count = 1 To TagCount
                            Try
                                ' Each tag slot starts with a flag; False means the slot is a
                                ' single placeholder, and it is skipped.
                                Dim IsTagAdded As Boolean = CBool(ValuesArray(IndexWithinArray))
                                If IsTagAdded Then
                                    IndexWithinArray += 1
                                    Dim localTag As New ClassTag(ValuesArray, IndexWithinArray, CurrentTime, True)
                                    Dim TagNameLookUpCode As String
                                    If TagsGroupName = "" Then
                                        TagNameLookUpCode = localTag.Name
                                    Else
                                        TagNameLookUpCode = TagsGroupName & "." & localTag.Name
                                    End If

                                    ' Dictionary.Add throws on a duplicate full name; that tag is
                                    ' then logged as a load error and the loop goes on.
                                    m_Tags.Add(TagNameLookUpCode, localTag)
                                    TagSetChanged()
                                Else
                                    IndexWithinArray += 1
                                End If
                            Catch ex As Exception
                                If m_LogErrors = True Then LogError("ClassGroup: Constructor from tag file: Error loading Tag: Exception: " & ex.Message)
                            End Try
                        Next
                    End SyncLock
                End If

                GroupCount = CInt(ValuesArray(IndexWithinArray))
                IndexWithinArray += 1
                SyncLock colGroups
                    For Count = 1 To GroupCount
                        ' Groups use the same flag scheme as tags. GetDataToStore writes a lone
                        ' False for a group that failed to serialize, and that is skipped here as
                        ' one slot.
                        Dim IsGroupAdded As Boolean = CBool(ValuesArray(IndexWithinArray))
                        If IsGroupAdded Then
                            IndexWithinArray += 1
                            ' The nested constructor moves IndexWithinArray past the whole child
                            ' record, its own subgroups included.
                            Dim localgroup As ClassGroup = New ClassGroup(ValuesArray, IndexWithinArray, CurrentTime, Me)
                            colGroups.Add(localgroup.Name, localgroup)
                        Else
                            IndexWithinArray += 1
                        End If
                    Next
                End SyncLock

                ' ISA-95 / Batch taxonomy (v4+ sidecar)
                If GroupVersionNumber >= 4 Then
                    Try
                        ' Eight slots come in a fixed order: the level, the work-center type, the
                        ' work-unit type, then the five strings. A negative type value means no
                        ' value.
                        m_Isa95Level = CType(CInt(ValuesArray(IndexWithinArray)), Isa95Level)
                        IndexWithinArray += 1
                        Dim wcInt As Integer = CInt(ValuesArray(IndexWithinArray))
                        IndexWithinArray += 1
                        If wcInt >= 0 Then m_Isa95WorkCenterType = CType(wcInt, Isa95WorkCenterType)
                        Dim wuInt As Integer = CInt(ValuesArray(IndexWithinArray))
                        IndexWithinArray += 1
                        If wuInt >= 0 Then m_Isa95WorkUnitType = CType(wuInt, Isa95WorkUnitType)
                        m_ExportNameOverride = TryCast(ValuesArray(IndexWithinArray), String)
                        IndexWithinArray += 1
                        m_SiteId = TryCast(ValuesArray(IndexWithinArray), String)
                        IndexWithinArray += 1
                        m_WorkUnitId = TryCast(ValuesArray(IndexWithinArray), String)
                        IndexWithinArray += 1
                        m_EquipmentModuleId = TryCast(ValuesArray(IndexWithinArray), String)
                        IndexWithinArray += 1
                        m_ControlModuleId = TryCast(ValuesArray(IndexWithinArray), String)
                        IndexWithinArray += 1
                    Catch
                        'If the fields are not present in the serialized data, defaults are used
                    End Try
                End If

            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassGroup: New from file: Exception: " & ex.Message)
            End Try
        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassGroup: New from file: Main Exception: " & ex.Message)
        End Try
        ' Example: a leaf group with no subgroups is written as 13 slots (flag, version, size,
        ' name, group count and eight ISA-95 values), with size 12. If the flag sits at index 10,
        ' the version is at 11, and 11 + 12 = 23 is the first slot after the record. This jump
        ' also realigns the index when a read stops part way. For versions below 3, BytesIndex
        ' stays -1 and the index stays where the reads stopped.
        If BytesIndex > -1 Then     'Allows backward compatibility if the number of stored values for a group ever changed
            IndexWithinArray = LastIndex + BytesIndex
        End If
    End Sub

    ''' <summary>
    ''' Builds this group's record for the list format: flag True, version 4, a size slot, the name,
    ''' a count slot, each subgroup's full record in turn, then the eight ISA-95 values. The slots
    ''' are filled once their values are known. Tags are not written in this record. On an exception
    ''' the result is a single False, which the reader treats as an absent group.
    ''' </summary>
    Friend Function GetDataToStore() As List(Of Object)
        Try
            Dim localData As New List(Of Object)
            '
            ' this version number if for backward compatibility if the number of values stored for a tag ever changed
            '
            Dim ClassVersionNumber As Integer = 4
            localData.Add(True)
            localData.Add(ClassVersionNumber) 'Added when the [byte()] was added and old similar formats needed to be supported
            '
            ' Placeholder for data size
            '
            Dim LastSizeIndex As Integer = localData.Count
            ' This placeholder is replaced at the end by Count - 1, the number of slots after the
            ' flag, which the reader adds to the version's index to skip the record.
            localData.Add(-1)
            '
            '
            localData.Add(Name)
            Dim LastTagsIndex, TagCount As Integer
            TagCount = 0
            LastTagsIndex = localData.Count
            ' TagCount here counts subgroups. The reader takes this slot as the group count for
            ' versions 2 and up.
            localData.Add(0)
            SyncLock colGroups
                For Each sGroup As System.Collections.Generic.KeyValuePair(Of String, Object) In colGroups
                    Dim localgroup As ClassGroup = CType(sGroup.Value, ClassGroup)
                    If localgroup IsNot Nothing Then
                        TagCount = TagCount + 1
                        ' Child records are nested inline, each starting with its own flag and
                        ' carrying its own size slot.
                        localData.AddRange(localgroup.GetDataToStore())
                    End If
                Next
            End SyncLock
            localData(LastTagsIndex) = TagCount
            ' ISA-95 / Batch taxonomy (v4 sidecar)
            localData.Add(CInt(m_Isa95Level))
            localData.Add(If(m_Isa95WorkCenterType.HasValue, CInt(m_Isa95WorkCenterType.Value), -1))
            localData.Add(If(m_Isa95WorkUnitType.HasValue, CInt(m_Isa95WorkUnitType.Value), -1))
            localData.Add(m_ExportNameOverride)
            localData.Add(m_SiteId)
            localData.Add(m_WorkUnitId)
            localData.Add(m_EquipmentModuleId)
            localData.Add(m_ControlModuleId)
            '
            ' Change Bytes To Store data size
            '
            localData(LastSizeIndex) = localData.Count - 1
            Return localData
        Catch ex As Exception
            Dim localData As New List(Of Object)
            localData.Add(False)
            If m_LogErrors = True Then LogError("ClassGroup: GetDataToStore: Main Exception: " & ex.Message)
            Return localData
        End Try
    End Function

End Class
