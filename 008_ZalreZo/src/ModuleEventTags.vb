''' <summary>
''' Keeps a shared table of event tags, each linking a target tag name to a source tag name, and
''' turns queued edits to that table into client-tag removals and additions. ClassEventTag holds one
''' entry and three pending-work flags: construction sets Added, ChangeSourceTagName sets Changed,
''' and Remove clears both and sets the removal flag. AddEventTag and RemoveEventTag only edit
''' colEventTags under its lock and raise EventTagNeedsProcessing. ProcessEventTags later runs any
''' requested class-based pruning passes. It then deletes flagged entries through RemoveClientTags,
''' registers added entries with OASClientTags.AddClientTags, and replaces changed entries by
''' removing and re-adding them. Several steps coordinate with the raw-value processing routine
''' through request flags and wait/set events, waiting at most 10000 ms each time.
''' </summary>
Friend Class ClassEventTag

    ''' <summary>
    ''' Key under which the entry is stored in colEventTags; it is set only in the constructor, so
    ''' ProcessEventTags can always find and delete the entry by it.
    ''' </summary>
    Private m_TargetName As String
    Private m_SourceTagName As String
    ''' <summary>
    ''' Pending-work flags read by ProcessEventTags. Added and Changed are cleared through the Reset
    ''' methods once handled, while the removal flag is never cleared because the entry itself is
    ''' deleted from colEventTags instead.
    ''' </summary>
    Private m_Added As Boolean = False
    Private m_Remove As Boolean = False
    Private m_Changed As Boolean = False

    Public ReadOnly Property TargetName As String
        Get
            Return m_TargetName
        End Get
    End Property
    Public ReadOnly Property SourceTagName As String
        Get
            Return m_SourceTagName
        End Get
    End Property
    Public ReadOnly Property Added As Boolean
        Get
            Return m_Added
        End Get
    End Property
    Public ReadOnly Property RemoveNeeded As Boolean
        Get
            Return m_Remove
        End Get
    End Property
    Public ReadOnly Property Changed As Boolean
        Get
            Return m_Changed
        End Get
    End Property

    ''' <summary>
    ''' Called by ProcessEventTags once the entry has been queued for AddClientTags, so later passes
    ''' do not add it again unless runtime is starting.
    ''' </summary>
    Public Sub ResetAdded()
        m_Added = False
    End Sub
    Public Sub ResetChanged()
        m_Changed = False
    End Sub
    ''' <summary>
    ''' A new entry starts with Added set, so the next ProcessEventTags call that does its add step
    ''' creates the client tags for it.
    ''' </summary>
    Public Sub New(ByVal TargetName As String, ByVal SourceTagName As String)
        MyBase.New()
        m_TargetName = TargetName
        m_SourceTagName = SourceTagName
        m_Added = True
    End Sub
    ''' <summary>
    ''' Only records the new source; ProcessEventTags later removes the target's client tags and
    ''' adds them again with this source name.
    ''' </summary>
    Public Sub ChangeSourceTagName(ByVal SourceTagName As String)
        m_SourceTagName = SourceTagName
        m_Changed = True
    End Sub
    ''' <summary>
    ''' Clearing Added and Changed keeps a removed entry out of the add and change steps, even when
    ''' both were still pending.
    ''' </summary>
    Public Sub Remove()
        m_Added = False
        m_Changed = False
        m_Remove = True
    End Sub

End Class
Friend Class OASEventTags
    ''' <summary>
    ''' Progress marker written at each stage of ProcessEventTags, reset to 0 at its start and set
    ''' to 26 at its end, so other code can tell which stage the last call reached; the local Idx
    ''' gives a finer position for the error log.
    ''' </summary>
    Friend Shared m_LastIndexInProcessEventTags As Integer

    ''' <summary>
    ''' Add an Event Tag
    ''' </summary>
    ''' <param name="TargetName">Target Tag Name</param>
    ''' <param name="SourceTagName">Source Tag Name</param>
    ''' <remarks>This adds a new or changes an existing Event Tag</remarks>
    Friend Shared Sub AddEventTag(ByVal TargetName As String, ByVal SourceTagName As String)
        Try
            ' The lookup and the insert share one lock, so two callers cannot both find the name
            ' missing and add it twice.
            SyncLock colEventTags
                Dim EventTag As ClassEventTag
                ' A failed indexer lookup, such as for a name not yet in the table, is treated the
                ' same as an absent entry.
                Try
                    EventTag = colEventTags(TargetName)
                Catch ex As Exception
                    EventTag = Nothing
                End Try
                If EventTag Is Nothing Then
                    EventTag = New ClassEventTag(TargetName, SourceTagName)
                    colEventTags.Add(TargetName, EventTag)
                Else
                    ' An existing entry keeps its target name and only has its source replaced;
                    ' ChangeSourceTagName does not clear the removal flag, so an entry already
                    ' marked for removal is still deleted by ProcessEventTags.
                    EventTag.ChangeSourceTagName(SourceTagName)
                End If
            End SyncLock
            ' Raised after the lock is released; ProcessEventTags skips its remove, add and change
            ' steps unless this flag or RuntimeStarting is set.
            EventTagNeedsProcessing = True
        Catch ex As Exception
            ' Errors are logged only when error logging is on and are never passed back to the
            ' caller.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: AddEventTag: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Remove an Event Tag
    ''' </summary>
    ''' <param name="TargetName">Target Tag Name</param>
    Friend Shared Sub RemoveEventTag(ByVal TargetName As String)
        Try
            SyncLock colEventTags
                ' A name not in the table is ignored, but the processing flag below is still
                ' raised.
                If colEventTags.ContainsKey(TargetName) Then
                    Dim EventTag As ClassEventTag = colEventTags(TargetName)
                    ' Marks rather than deletes, so the entry stays in the table until
                    ' ProcessEventTags has removed its client tags and then the entry itself.
                    If EventTag IsNot Nothing Then EventTag.Remove()
                End If
            End SyncLock
            EventTagNeedsProcessing = True
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: RemoveEventTag: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Remove Client Tags
    ''' </summary>
    ''' <param name="TagNames">Array of String Tag Names</param>
    ''' <param name="ReferenceGroups">Array of String Reference Group Names</param>
    ''' <param name="ParameterTypeStrings">Array of String Parameter Type Strings</param>
    ''' <param name="CalcTagsRemoved">True = remove calc tags; False = do not</param>
    Private Shared Sub RemoveClientTags(
                ByVal TagNames() As String,
                ByVal ReferenceGroups() As String,
                ByVal ParameterTypeStrings() As String,
                ByVal CalcTagsRemoved As Boolean
        )
        ' The three arrays are read in parallel by index, so ReferenceGroups and
        ' ParameterTypeStrings must be at least as long as TagNames.
        Dim fullTagPath As String
        Dim tagName As String
        Dim IsClassDB As Boolean
        Dim IsClassAlarmDB As Boolean
        Dim IsClassAlarmNotification As Boolean
        Dim IsClassReport As Boolean
        Dim IsClassRecipe As Boolean
        Dim IsClassDriver As Boolean

        Try
            IsClassDB = False
            IsClassAlarmDB = False
            IsClassAlarmNotification = False
            IsClassReport = False
            IsClassRecipe = False
            IsClassDriver = False

            For Idx As Integer = 0 To TagNames.GetLength(0) - 1
                ' Example: tag "PumpEvt" with group "Grp" and type "Value" gives
                ' "Grp.PumpEvt.Value". ProcessEventTags passes empty groups and types, which gives
                ' "PumpEvt." with a trailing dot.
                If ReferenceGroups(Idx) = "" Then
                    fullTagPath = TagNames(Idx) & "." & ParameterTypeStrings(Idx)
                Else
                    fullTagPath = ReferenceGroups(Idx) & "." & TagNames(Idx) & "." & ParameterTypeStrings(Idx)
                End If
                tagName = TagNames(Idx)

                ' Reset for every tag so that one tag's class match does not carry over to the
                ' next.
                IsClassDB = False
                IsClassAlarmDB = False
                IsClassAlarmNotification = False
                IsClassReport = False
                IsClassRecipe = False
                IsClassDriver = False

                ' Only names longer than 40 characters are tested, which also keeps every
                ' Substring call within range; a name of 40 or fewer characters always takes the
                ' plain-tag path.
                If tagName.Length > 40 Then
                    If tagName.Substring(0, 17) = "OPCSystemsClassDB" Then IsClassDB = True
                    If tagName.Substring(0, 22) = "OPCSystemsClassAlarmDB" Then IsClassAlarmDB = True
                    If tagName.Substring(0, 32) = "OPCSystemsClassAlarmNotification" Then IsClassAlarmNotification = True
                    If tagName.Substring(0, 21) = "OPCSystemsClassReport" Then IsClassReport = True
                    If tagName.Substring(0, 21) = "OPCSystemsClassRecipe" Then IsClassRecipe = True
                    If tagName.Substring(0, 21) = "OPCSystemsClassDriver" Then IsClassDriver = True
                End If

                If OASRuntime.m_InRuntime = True Then
                    ' The handshake happens only when none of the four other operations holds
                    ' permission over the raw-value processing.
                    If OASTags.OKToTagCSVImportForProcessAllClientRawValues = False And OASClientTags.OKToSetTagFromSingleForProcessAllClientRawValues = False And OASClientTags.OKToTagConfigForProcessAllClientRawValues = False And OASClientTags.OKToAddTagWithParametersForProcessAllClientRawValues = False Then
                        OASClientTags.RemoveClientTagsRequestForProcessAllClientRawValues = True
                        ' Waits up to 10000 ms for the raw-value routine to answer the request.
                        ' The wait result is not checked, so removal goes ahead after a timeout
                        ' too, and Reset readies the event for the next tag.
                        OASClientTags.m_Ev_RmCtAllSet.Wait(10000)
                        OASClientTags.m_Ev_RmCtAllSet.Reset()
                    End If
                End If

                SyncLock colTagClientValues
                    ' With no client values at all, the index maps are left untouched for this
                    ' tag.
                    If colTagClientValues.Count > 0 Then
                        ' Class-prefixed tags are indexed by plain tag name in
                        ' colTagClientDBEvents, while all other tags are indexed by full path in
                        ' the calc or tag maps.
                        If IsClassDB = True Or IsClassAlarmDB = True Or IsClassAlarmNotification = True Or IsClassReport = True Or IsClassRecipe = True Or IsClassDriver = True Then
                            If colTagClientDBEvents.ContainsKey(TagNames(Idx)) Then
                                Dim clientTags As HashSet(Of String) = colTagClientDBEvents(TagNames(Idx))
                                For Each clientTagName In clientTags
                                    If colTagClientValues.ContainsKey(clientTagName) Then
                                        ' When RemoveDBEvent returns True the whole client value
                                        ' is dropped from colTagClientValues; otherwise it stays
                                        ' for its other references.
                                        If CType(colTagClientValues(clientTagName), ClassTagClientValue).RemoveDBEvent(TagNames(Idx)) Then
                                            colTagClientValues.Remove(clientTagName)
                                        End If
                                    End If
                                Next
                                ' The mapping is dropped after all its client names are handled,
                                ' so later calls do not revisit it.
                                colTagClientDBEvents.Remove(TagNames(Idx))
                            End If
                        Else
                            ' CalcTagsRemoved picks which full-path index is searched;
                            ' ProcessEventTags always passes False, so event tags go through
                            ' colTagClientTags.
                            If CalcTagsRemoved Then
                                If colTagClientCalcs.ContainsKey(fullTagPath) Then
                                    Dim clientTags As HashSet(Of String) = colTagClientCalcs(fullTagPath)
                                    For Each clientTagName In clientTags
                                        If colTagClientValues.ContainsKey(clientTagName) Then
                                            If CType(colTagClientValues(clientTagName), ClassTagClientValue).RemoveTagParameter(fullTagPath) Then
                                                colTagClientValues.Remove(clientTagName)
                                            End If
                                        End If
                                    Next
                                    colTagClientCalcs.Remove(fullTagPath)
                                End If
                            Else
                                If colTagClientTags.ContainsKey(fullTagPath) Then
                                    Dim clientTags As HashSet(Of String) = colTagClientTags(fullTagPath)
                                    For Each clientTagName In clientTags
                                        If colTagClientValues.ContainsKey(clientTagName) Then
                                            If CType(colTagClientValues(clientTagName), ClassTagClientValue).RemoveTagParameter(fullTagPath) Then
                                                colTagClientValues.Remove(clientTagName)
                                            End If
                                        End If
                                    Next
                                    colTagClientTags.Remove(fullTagPath)
                                End If
                            End If
                        End If
                    End If
                End SyncLock

                ' The request is cleared and the raw-value routine released through
                ' m_Ev_RmCtAllClr after every tag, so the handshake repeats once per tag rather
                ' than once per call.
                OASClientTags.RemoveClientTagsRequestForProcessAllClientRawValues = False
                OASClientTags.OKToRemoveClientTagsForProcessAllClientRawValues = False
                OASClientTags.OKToRemoveClientTagsForProcessAllClientRawValues = False
                OASClientTags.m_Ev_RmCtAllClr.Set()
            Next
        Catch ex As Exception
            ' The catch performs the same release so the other routine is not left waiting; tags
            ' after the failing one are not processed.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RemoveClientTags: Main Exception: " & ex.Message)
            OASClientTags.RemoveClientTagsRequestForProcessAllClientRawValues = False
            OASClientTags.OKToRemoveClientTagsForProcessAllClientRawValues = False
            OASClientTags.OKToRemoveClientTagsForProcessAllClientRawValues = False
            OASClientTags.m_Ev_RmCtAllClr.Set()
        End Try
    End Sub
    Friend Shared Sub ProcessEventTags(RuntimeStarting As Boolean)
        ' Outside runtime the call does nothing, and pending flags and marks stay for a later
        ' call.
        If OASRuntime.m_InRuntime = True Then
            Dim Idx As Integer = 0
            Try
                ' Stage values written below run from 0 up to 26 in order, so the last value shows
                ' how far the call got.
                m_LastIndexInProcessEventTags = 0
                Dim tagName As String
                Dim EventTag As ClassEventTag
                Dim tmpClassName As String

                ' Each pruning pass runs only when its request flag is set and clears that flag
                ' before scanning, so one request gives one pass. Passes only mark entries;
                ' deletion happens in the processing block below, which runs only when
                ' EventTagNeedsProcessing or RuntimeStarting is set.
                If RemoveEventTagsOfUnusedClassDBs = True Then
                    RemoveEventTagsOfUnusedClassDBs = False
                    m_LastIndexInProcessEventTags = 1
                    Idx = 1
                    SyncLock colEventTags
                        If colEventTags.Count > 0 Then
                            Idx = 2
                            ' Remove only changes flags on the entry, so calling it while
                            ' enumerating the dictionary does not alter the collection.
                            For Each kvp As KeyValuePair(Of String, Object) In colEventTags
                                EventTag = CType(kvp.Value, ClassEventTag)
                                Idx = 3
                                If EventTag IsNot Nothing Then
                                    Idx = 4
                                    tagName = EventTag.TargetName
                                    Idx = 5
                                    ' Every pruning pass marks target names of 41 characters or
                                    ' fewer that start with its class prefix for removal. Longer names carry
                                    ' the class name from index 41 on, so a 45-character name
                                    ' yields its last 4 characters as the class name.
                                    If tagName.Length > 41 Then
                                        Idx = 6
                                        If tagName.Substring(0, 17) = "OPCSystemsClassDB" Then
                                            Idx = 7
                                            tmpClassName = tagName.Substring(41)
                                            Idx = 8
                                            Try
                                                ' A class name with no matching DB marks the tag. A
                                                ' lookup exception is logged and the tag is kept.
                                                Dim ClassDB As ClassDB = OASDataLog.DBs.GetDB(tmpClassName)
                                                Idx = 9
                                                If ClassDB Is Nothing Then
                                                    Idx = 10
                                                    EventTag.Remove()
                                                End If
                                            Catch ex As Exception
                                                If OASLogs.m_LogErrors Then OASLogs.LogError("ProcessEventTags OPCSystemsClassDB Exception: " & ex.Message)
                                            End Try
                                        End If
                                    ElseIf tagName.StartsWith("OPCSystemsClassDB", StringComparison.Ordinal) Then
                                        Idx = 11
                                        EventTag.Remove()
                                    End If
                                End If

                            Next
                        End If
                    End SyncLock
                End If
                Idx = 12

                m_LastIndexInProcessEventTags = 2
                ' Same scan as the DB pass, here checked against the alarm DB list.
                If RemoveEventTagsOfUnusedClassAlarmDBs = True Then
                    RemoveEventTagsOfUnusedClassAlarmDBs = False
                    m_LastIndexInProcessEventTags = 3
                    Idx = 13
                    SyncLock colEventTags
                        Idx = 14
                        If colEventTags.Count > 0 Then
                            Idx = 15
                            For Each kvp As KeyValuePair(Of String, Object) In colEventTags
                                Idx = 16
                                EventTag = CType(kvp.Value, ClassEventTag)
                                Idx = 17
                                If EventTag IsNot Nothing Then
                                    Idx = 18
                                    tagName = EventTag.TargetName
                                    Idx = 19
                                    If tagName.Length > 41 Then
                                        Idx = 20
                                        If tagName.Substring(0, 22) = "OPCSystemsClassAlarmDB" Then
                                            Idx = 21
                                            tmpClassName = tagName.Substring(41)
                                            Idx = 22
                                            Try
                                                ' A name missing from the alarm DB list marks the
                                                ' tag, and an exception leaves it unmarked.
                                                If OASAlarmLog.AlarmDBs.GetDB(tmpClassName) Is Nothing Then
                                                    EventTag.Remove()
                                                End If
                                            Catch ex As Exception
                                                If OASLogs.m_LogErrors Then OASLogs.LogError("ProcessEventTags OPCSystemsClassAlarmDB Exception: " & ex.Message)
                                            End Try
                                        End If
                                    ElseIf tagName.StartsWith("OPCSystemsClassAlarmDB", StringComparison.Ordinal) Then
                                        Idx = 23
                                        EventTag.Remove()
                                    End If
                                End If
                            Next
                        End If
                    End SyncLock
                End If
                Idx = 24

                m_LastIndexInProcessEventTags = 4
                ' Same scan again for alarm notifications, checked as a key of colNotifications,
                ' so the class name must match a stored key exactly.
                If RemoveEventTagsOfUnusedClassAlarmNotifications = True Then
                    RemoveEventTagsOfUnusedClassAlarmNotifications = False
                    m_LastIndexInProcessEventTags = 5
                    Idx = 25
                    SyncLock colEventTags
                        Idx = 26
                        If colEventTags.Count > 0 Then
                            Idx = 27
                            For Each kvp As KeyValuePair(Of String, Object) In colEventTags
                                Idx = 28
                                EventTag = CType(kvp.Value, ClassEventTag)
                                Idx = 29
                                If EventTag IsNot Nothing Then
                                    Idx = 30
                                    tagName = EventTag.TargetName
                                    Idx = 31
                                    If tagName.Length > 41 Then
                                        Idx = 32
                                        If tagName.Substring(0, 32) = "OPCSystemsClassAlarmNotification" Then
                                            Idx = 33
                                            tmpClassName = tagName.Substring(41)
                                            Idx = 34
                                            Try
                                                If OASAlarmNotification.AlarmNotifications.colNotifications.ContainsKey(tmpClassName) = False Then
                                                    EventTag.Remove()
                                                End If
                                            Catch ex As Exception
                                                If OASLogs.m_LogErrors Then OASLogs.LogError("ProcessEventTags OPCSystemsClassAlarmNotification Exception: " & ex.Message)
                                            End Try
                                        End If
                                    ElseIf tagName.StartsWith("OPCSystemsClassAlarmNotification", StringComparison.Ordinal) Then
                                        Idx = 35
                                        m_LastIndexInProcessEventTags = 6
                                        EventTag.Remove()
                                    End If
                                End If
                            Next
                        End If
                    End SyncLock
                End If
                m_LastIndexInProcessEventTags = 7
                Idx = 36

                ' Same scan for reports, where GetReport returning Nothing marks the tag.
                If RemoveEventTagsOfUnusedClassReports = True Then
                    RemoveEventTagsOfUnusedClassReports = False
                    m_LastIndexInProcessEventTags = 8
                    Idx = 37
                    SyncLock colEventTags
                        Idx = 38
                        If colEventTags.Count > 0 Then
                            Idx = 39
                            For Each kvp As KeyValuePair(Of String, Object) In colEventTags
                                Idx = 40
                                EventTag = CType(kvp.Value, ClassEventTag)
                                Idx = 41
                                If EventTag IsNot Nothing Then
                                    Idx = 42
                                    tagName = EventTag.TargetName
                                    Idx = 43
                                    If tagName.Length > 41 Then
                                        Idx = 44
                                        If tagName.Substring(0, 21) = "OPCSystemsClassReport" Then
                                            Idx = 45
                                            tmpClassName = tagName.Substring(41)
                                            Idx = 46
                                            Try
                                                If OASReports.Reports.GetReport(tmpClassName) Is Nothing Then
                                                    EventTag.Remove()
                                                End If
                                            Catch ex As Exception
                                                If OASLogs.m_LogErrors Then OASLogs.LogError("ProcessEventTags OPCSystemsClassReport Exception: " & ex.Message)
                                            End Try
                                        End If
                                    ElseIf tagName.StartsWith("OPCSystemsClassReport", StringComparison.Ordinal) Then
                                        Idx = 47
                                        EventTag.Remove()
                                    End If
                                End If
                            Next
                        End If
                    End SyncLock
                End If
                m_LastIndexInProcessEventTags = 9
                Idx = 48

                ' Same scan for recipes, where GetRecipe returning Nothing marks the tag.
                If RemoveEventTagsOfUnusedClassRecipes = True Then
                    RemoveEventTagsOfUnusedClassRecipes = False
                    m_LastIndexInProcessEventTags = 10
                    Idx = 49
                    SyncLock colEventTags
                        Idx = 50
                        If colEventTags.Count > 0 Then
                            Idx = 51
                            For Each kvp As KeyValuePair(Of String, Object) In colEventTags
                                Idx = 52
                                EventTag = CType(kvp.Value, ClassEventTag)
                                Idx = 53
                                If EventTag IsNot Nothing Then
                                    Idx = 54
                                    tagName = EventTag.TargetName
                                    Idx = 55
                                    If tagName.Length > 41 Then
                                        Idx = 56
                                        If tagName.Substring(0, 21) = "OPCSystemsClassRecipe" Then
                                            Idx = 57
                                            tmpClassName = tagName.Substring(41)
                                            Idx = 58
                                            Try
                                                If OASRecipes.Recipes.GetRecipe(tmpClassName) Is Nothing Then
                                                    EventTag.Remove()
                                                End If
                                            Catch ex As Exception
                                                If OASLogs.m_LogErrors Then OASLogs.LogError("ProcessEventTags OPCSystemsClassRecipe Exception: " & ex.Message)
                                            End Try
                                        End If
                                    ElseIf tagName.StartsWith("OPCSystemsClassRecipe", StringComparison.Ordinal) Then
                                        Idx = 59
                                        EventTag.Remove()
                                    End If
                                End If
                            Next
                        End If
                    End SyncLock
                End If
                m_LastIndexInProcessEventTags = 11
                Idx = 60

                ' RuntimeStarting forces this block even with no pending edits, and below it also
                ' makes every remaining entry count as added.
                If EventTagNeedsProcessing = True Or RuntimeStarting = True Then
                    EventTagNeedsProcessing = False

                    Dim RemTargetNames As New List(Of String)
                    Dim RemReferenceGroups As New List(Of String)
                    Dim RemParameterTypeStrings As New List(Of String)

                    m_LastIndexInProcessEventTags = 12
                    Idx = 61
                    ' Each pass finds at most one entry marked for removal and restarts after
                    ' deleting it, so k marked entries take k+1 scans of the table.
                    Dim goAgain As Boolean = True
                    Do While goAgain = True
                        goAgain = False
                        Idx = 62
                        SyncLock colEventTags
                            Idx = 63
                            If colEventTags.Count > 0 Then
                                Idx = 64
                                For Each kvp As KeyValuePair(Of String, Object) In colEventTags
                                    Idx = 65
                                    EventTag = CType(kvp.Value, ClassEventTag)
                                    Idx = 66
                                    If EventTag.RemoveNeeded = True Then
                                        Idx = 67
                                        goAgain = True
                                        m_LastIndexInProcessEventTags = 13
                                        Idx = 68
                                        RemTargetNames.Add(EventTag.TargetName)
                                        Idx = 69
                                        RemReferenceGroups.Add("")
                                        Idx = 70
                                        RemParameterTypeStrings.Add("")
                                        Idx = 71
                                        ' The entry is deleted during enumeration and Exit For
                                        ' follows at once, because continuing to enumerate the
                                        ' changed dictionary would throw; goAgain then restarts
                                        ' the scan.
                                        colEventTags.Remove(EventTag.TargetName)
                                        Exit For
                                    End If
                                Next
                            End If
                        End SyncLock
                    Loop
                    Idx = 72

                    m_LastIndexInProcessEventTags = 14
                    ' RemoveClientTags is called after the colEventTags lock is released, so the
                    ' table is not held during its per-tag waits of up to 10000 ms.
                    If RemTargetNames.Count > 0 Then
                        Idx = 73
                        RemoveClientTags(RemTargetNames.ToArray, RemReferenceGroups.ToArray, RemParameterTypeStrings.ToArray, False)
                    End If

                    m_LastIndexInProcessEventTags = 15
                    Idx = 74
                    Dim AddTargetNames As New List(Of String)
                    Dim AddSourceTagPaths As New List(Of String)
                    Dim AddReferenceGroups As New List(Of String)
                    Dim AddParameterTypeStrings As New List(Of String)

                    SyncLock colEventTags
                        Idx = 75
                        If colEventTags.Count > 0 Then
                            Idx = 76
                            For Each kvp As KeyValuePair(Of String, Object) In colEventTags
                                Idx = 77
                                EventTag = CType(kvp.Value, ClassEventTag)
                                Idx = 78
                                ' When runtime is starting, every entry is re-added whatever its
                                ' Added flag says.
                                If EventTag.Added = True Or RuntimeStarting = True Then
                                    Idx = 79
                                    AddTargetNames.Add(EventTag.TargetName)
                                    Idx = 80
                                    AddSourceTagPaths.Add(EventTag.SourceTagName)
                                    Idx = 81
                                    AddReferenceGroups.Add("")
                                    Idx = 82
                                    AddParameterTypeStrings.Add("")
                                    Idx = 83
                                    EventTag.ResetAdded()
                                    Idx = 84
                                    m_LastIndexInProcessEventTags = 16
                                    ' A second lock is taken while colEventTags is still held.
                                    ' Each source name is queued at most once, with the value
                                    ' False, in TagsToRefreshFromClientsHashTable.
                                    SyncLock TagsToRefreshFromClientsHashTable
                                        Idx = 85
                                        Idx = 86
                                        If TagsToRefreshFromClientsHashTable.ContainsKey(EventTag.SourceTagName) = False Then
                                            Idx = 87
                                            TagsToRefreshFromClientsHashTable.Add(EventTag.SourceTagName, False)
                                        End If
                                    End SyncLock
                                End If
                            Next
                        End If
                    End SyncLock
                    m_LastIndexInProcessEventTags = 17
                    Idx = 88

                    ' The four arrays line up by index, with empty reference groups and parameter
                    ' types for every event tag.
                    If AddTargetNames.Count > 0 Then
                        Idx = 89
                        OASClientTags.AddClientTags(
                            AddTargetNames.ToArray,
                            AddReferenceGroups.ToArray,
                            AddParameterTypeStrings.ToArray,
                            AddSourceTagPaths.ToArray,
                            True,
                            OASClientTags.ClientTagValueUpdateType.None
                        )
                    End If
                    Idx = 90

                    m_LastIndexInProcessEventTags = 18
                    Dim RemChangedTargetNames As New List(Of String)
                    Dim RemChangedReferenceGroups As New List(Of String)
                    Dim RemChangedParameterTypeStrings As New List(Of String)

                    Dim AddChangedTargetNames As New List(Of String)
                    Dim AddChangedSourceTagPaths As New List(Of String)
                    Dim AddChangedReferenceGroups As New List(Of String)
                    Dim AddChangedParameterTypeStrings As New List(Of String)
                    Idx = 91

                    SyncLock colEventTags
                        Idx = 92
                        If colEventTags.Count > 0 Then
                            Idx = 93
                            For Each kvp As KeyValuePair(Of String, Object) In colEventTags
                                Idx = 94
                                EventTag = CType(kvp.Value, ClassEventTag)
                                Idx = 95
                                ' A change is handled as remove then add. An entry that was both
                                ' Added and Changed was already added above, and here it is
                                ' removed and added again.
                                If EventTag.Changed = True Then
                                    Idx = 96
                                    RemChangedTargetNames.Add(EventTag.TargetName)
                                    Idx = 97
                                    RemChangedReferenceGroups.Add("")
                                    Idx = 98
                                    RemChangedParameterTypeStrings.Add("")
                                    Idx = 99

                                    AddChangedTargetNames.Add(EventTag.TargetName)
                                    Idx = 100
                                    AddChangedSourceTagPaths.Add(EventTag.SourceTagName)
                                    Idx = 101
                                    AddChangedReferenceGroups.Add("")
                                    Idx = 102
                                    AddChangedParameterTypeStrings.Add("")
                                    Idx = 103
                                    EventTag.ResetChanged()
                                    Idx = 104

                                    m_LastIndexInProcessEventTags = 19
                                    SyncLock TagsToRefreshFromClientsHashTable
                                        Idx = 105
                                        If TagsToRefreshFromClientsHashTable.ContainsKey(EventTag.SourceTagName) = False Then
                                            Idx = 106
                                            TagsToRefreshFromClientsHashTable.Add(EventTag.SourceTagName, False)
                                        End If
                                    End SyncLock
                                End If
                            Next
                        End If
                    End SyncLock
                    Idx = 107
                    m_LastIndexInProcessEventTags = 20


                    ' Old client tags for changed targets are removed before the re-add below, so
                    ' each target ends up tied to its new source.
                    If RemChangedTargetNames.Count > 0 Then
                        Idx = 108
                        RemoveClientTags(RemChangedTargetNames.ToArray, RemChangedReferenceGroups.ToArray, RemChangedParameterTypeStrings.ToArray, False)
                    End If
                    Idx = 109
                    m_LastIndexInProcessEventTags = 21

                    If AddChangedTargetNames.Count > 0 Then
                        Idx = 110
                        OASClientTags.AddClientTags(
                            AddChangedTargetNames.ToArray,
                            AddChangedReferenceGroups.ToArray,
                            AddChangedParameterTypeStrings.ToArray,
                            AddChangedSourceTagPaths.ToArray,
                            True,
                            OASClientTags.ClientTagValueUpdateType.None
                        )
                    End If
                    Idx = 111
                    m_LastIndexInProcessEventTags = 22

                    ' In Visual Basic And binds before Or, so this is true when anything was
                    ' removed or changed, or when additions exist and runtime is not starting. A
                    ' start-up call with only additions skips the refresh below.
                    If RemTargetNames.Count > 0 Or RemChangedTargetNames.Count > 0 Or AddChangedTargetNames.Count > 0 Or AddTargetNames.Count > 0 And RuntimeStarting = False Then
                        Idx = 112
                        ' This insures that EventTags will generate first CalcTags then GroupTags
                        Dim groupClientTagNames As New List(Of String)
                        m_LastIndexInProcessEventTags = 23
                        If OASRuntime.m_InRuntime = True Then
                            Idx = 113
                            ' Same permission check as in RemoveClientTags, here guarding the
                            ' ProcessEventTags01 handshake.
                            If OASTags.OKToTagCSVImportForProcessAllClientRawValues = False And OASClientTags.OKToSetTagFromSingleForProcessAllClientRawValues = False And OASClientTags.OKToTagConfigForProcessAllClientRawValues = False And OASClientTags.OKToAddTagWithParametersForProcessAllClientRawValues = False Then
                                Idx = 114
                                OASClientTags.ProcessEventTags01RequestForProcessAllClientRawValues = True
                                Idx = 115
                                ' before moving any groups wait until ProcessAllClientRawValues stablized
                                OASClientTags.m_Ev_PEvT1Set.Wait(10000)
                                ' The wait result is ignored, so after 10000 ms the code continues
                                ' regardless; Reset readies the event for the next call.
                                OASClientTags.m_Ev_PEvT1Set.Reset()
                                ' as we add these tags there will me new ClientTagValue Items
                            End If
                        End If
                        Idx = 116
                        SyncLock colTagClientValues
                            If colTagClientValues.Count > 0 Then
                                Idx = 117
                                ' make a list of Raw Group Tags for refresh of data below
                                For Each tagClientValue As ClassTagClientValue In colTagClientValues.Values
                                    ' Every client value's source path is collected, not only
                                    ' those touched in this call, and the same path can appear
                                    ' more than once.
                                    groupClientTagNames.Add(tagClientValue.SourceTagPath)
                                Next
                            End If
                        End SyncLock
                        Idx = 118

                        ' The raw-value routine is released as soon as the snapshot is taken,
                        ' before the slower refresh work below.
                        OASClientTags.ProcessEventTags01RequestForProcessAllClientRawValues = False
                        OASClientTags.OKToProcessEventTags01ForProcessAllClientRawValues = False
                        OASClientTags.OKToProcessEventTags01ForProcessAllClientRawValues = False
                        OASClientTags.m_Ev_PEvT1Clr.Set()

                        m_LastIndexInProcessEventTags = 24
                        Idx = 119
                        ' Refresh the values for tags in Groups that have Client Tags of Raw Values in those Groups
                        OASClientTags.AllClientTags.RefreshAllClientTagData(groupClientTagNames.ToArray, False)
                        m_LastIndexInProcessEventTags = 25
                        Idx = 120
                        ' Each collected name is refreshed once more on its own after the bulk
                        ' refresh, through a registered delegate or the tag parameter.
                        For Each tagName In groupClientTagNames
                            Idx = 121
                            ' The parameter part is stripped so the name matches the keys of
                            ' hashTableOfRefreshValues and the parameter lookup.
                            Dim pureTagName As String = GetFullTagNameWithoutParameter(tagName)
                            Idx = 122
                            SyncLock OASTags.hashTableOfRefreshValues
                                Idx = 123
                                Idx = 124
                                If OASTags.hashTableOfRefreshValues.ContainsKey(pureTagName) Then
                                    Idx = 125
                                    ' A registered refresh delegate takes precedence. Its
                                    ' exceptions are swallowed so one failing refresh does not
                                    ' stop the remaining names.
                                    Dim refreshMethod As DelegateRefreshValues = OASTags.hashTableOfRefreshValues(pureTagName)
                                    Try
                                        refreshMethod.Invoke(False, False, False, "")
                                    Catch ex As Exception
                                    End Try
                                Else
                                    Idx = 126
                                    ' Names starting with "DirectOPC:" that have no registered
                                    ' delegate are skipped.
                                    If pureTagName.StartsWith("DirectOPC:") = False Then
                                        Idx = 127
                                        Idx = 128
                                        ' Otherwise the parameter is looked up by full path. If
                                        ' found, its value is refreshed and then pushed to its
                                        ' client items; if not found, nothing happens.
                                        Dim ClientParameter As ClassParameter = OASTags.GetTag_Parameter_ByFullTagPath(pureTagName, False, False)
                                        If ClientParameter IsNot Nothing Then
                                            Idx = 129
                                            ClientParameter.RefreshValue(False, False, False, "")
                                            Idx = 130
                                            ClientParameter.RefreshAllClientItems()
                                        End If
                                    End If
                                End If
                            End SyncLock
                        Next
                    End If
                End If
                Idx = 131
                m_LastIndexInProcessEventTags = 26
            Catch ex As Exception
                ' The catch releases the ProcessEventTags01 handshake so the raw-value routine is
                ' not left waiting, and logs Idx to locate the failing step. Flags already reset
                ' and entries already deleted before the failure are not restored.
                OASClientTags.ProcessEventTags01RequestForProcessAllClientRawValues = False
                OASClientTags.OKToProcessEventTags01ForProcessAllClientRawValues = False
                OASClientTags.OKToProcessEventTags01ForProcessAllClientRawValues = False
                OASClientTags.m_Ev_PEvT1Clr.Set()
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: ProcessEventTags: Main Exception: " & ex.Message & " Error Index: " & Idx.ToString)
            End Try
        End If
    End Sub
End Class
