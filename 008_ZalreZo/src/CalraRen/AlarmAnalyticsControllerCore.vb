' Holds the shared state and core endpoints of the alarm analytics controller: readiness and
' coverage of the configured alarm databases, enumeration of configured alarm conditions, the
' alarm group inventory, and the shelf map with its retained file. The endpoints answer a missing
' session with 401 and read tags or databases afresh on each call. Shelves live in a dictionary
' guarded by _shelfLock. EnsureShelvesLoaded fills it lazily from the retained file before any
' read or write, and PersistShelves writes it back after each change. The suppression epoch
' counter lets other code in the assembly notice that shelving has changed.
Imports Microsoft.AspNetCore.Mvc
Imports ZalreZo.OASAlarmLog

Namespace CalraRen
Public Class AlarmAnalyticsControllerCore

    ''' <summary>
    ''' Eight hours, the longest shelf ShelveAlarm accepts.
    ''' </summary>
    Friend Const MaxShelfMinutes As Integer = 480
    ' Priority at or above which shelving needs an explicit confirmation.
    Private Const CriticalPriorityFloor As Integer = 900

    ''' <summary>
    ''' Case-sensitive list of the six condition names. They double as prefixes of the tag property
    ''' names written when shelving, such as Hi_DateRangeDisable.
    ''' </summary>
    Private Shared ReadOnly ValidLimits() As String = {"HiHi", "Hi", "Lo", "LoLo", "Dig", "ROC"}

    ' Shelving (timed, server-enforced suppression of chattering alarms).
    ' This reuses the alarm's own date-disable fields - _DateRangeDisable /
    ' _DateRangeDisableStart / _DateRangeDisableEnd. The tag's own attributes
    ' are the source of truth; the retained shelves file records the audit
    ' (who/why/until).
    Private Shared ReadOnly _shelfLock As New Object
    ''' <summary>
    ''' Keyed by ShelfKey with ordinal comparison; every read and write goes through _shelfLock.
    ''' </summary>
    Private Shared ReadOnly _shelves As New Dictionary(Of String, ShelfEntry)(StringComparer.Ordinal)
    ''' <summary>
    ''' Set by EnsureShelvesLoaded once a load attempt has completed; read and written only under
    ''' _shelfLock.
    ''' </summary>
    Private Shared _shelvesHydrated As Boolean = False

    ' Alarms in shelving state, keyed "tag.limit".
    Friend Class ShelfEntry
        ''' <summary>
        ''' StartUtc and EndUtc hold UTC; display code converts them to local time.
        ''' </summary>
        Public Property Tag As String
        Public Property Limit As String
        Public Property ByUser As String
        Public Property Reason As String
        Public Property StartUtc As DateTime
        Public Property EndUtc As DateTime
    End Class

    ' Bumped whenever a shelve or unshelve changes the suppression state.
    ' Monotonic counter: safe to read from any thread.
    Private Shared _suppressionEpoch As Integer = 0

    Friend Shared Sub BumpSuppressionEpoch()
        ' Interlocked.Increment makes concurrent bumps from shelve, unshelve and reaping each
        ' count once.
        System.Threading.Interlocked.Increment(_suppressionEpoch)
    End Sub

    Friend Shared Function SuppressionEpoch() As Integer
        ' CompareExchange with 0 and 0 is an atomic read: it writes 0 only when the value is
        ' already 0, so the counter is never changed.
        Return System.Threading.Interlocked.CompareExchange(_suppressionEpoch, 0, 0)
    End Function

#Region "Shared core (thds-facing namespace)"

    Public Shared Function GetReadiness(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        ' One entry per configured alarm database (+ its live logging state),
        ' each with its own checklist.
        Dim groups As New List(Of Object)
        Dim configured As Integer = 0
        Try
            ' Exceptions anywhere in the loop are swallowed, so a failing database ends the list
            ' early and the answer still carries the groups built so far.
            Dim dbs() As String = AlarmDBs.GetDBNames()
            If dbs IsNot Nothing Then
                For Each n As String In dbs
                    Dim ctr As ClassAlarmDB = AlarmDBs.GetDB(n)
                    If ctr IsNot Nothing Then
                        ' itemsChecked counts databases whose controller was found, not databases
                        ' that pass.
                        configured += 1
                        Dim checks = AlarmAnalyticsReadiness.Evaluate(
                            Function(k As String) As String
                                Select Case k
                                    Case "LoggingActive"
                                        Return If(ctr.LoggingActive, "True", "False")
                                    Case "LogToDB"
                                        Return If(ctr.LogToDB, "True", "False")
                                    Case "LogToCSV"
                                        Return If(ctr.LogToCSV, "True", "False")
                                    Case "LogOneRecordPerAlarm"
                                        Return If(ctr.LogOneRecordPerAlarm, "True", "False")
                                    Case "IncludeActiveAlarm"
                                        Return If(ctr.IncludeActiveAlarm, "True", "False")
                                    Case "IncludeNotActiveAlarm"
                                        Return If(ctr.IncludeNotActiveAlarm, "True", "False")
                                    Case "MinPriority"
                                        Return ctr.MinPriority.ToString()
                                    Case "MaxPriority"
                                        Return ctr.MaxPriority.ToString()
                                    Case "RemoveOldData"
                                        Return If(ctr.RemoveOldData, "True", "False")
                                    Case "RemoveOldDataDays"
                                        Return ctr.RemoveOldDataDays.ToString()
                                    Case "DateTimeFieldHighRes"
                                        Return If(ctr.DateTimeFieldHighRes, "True", "False")
                                    Case "DBProvider"
                                        Return ctr.DBProvider.ToString()
                                    Case Else
                                        Return ""
                                End Select
                            End Function)
                        ' The grade is derived from the same checks that are returned alongside
                        ' it.
                        Dim grade As String = AlarmAnalyticsReadiness.Grade(checks)
                        groups.Add(New With {.name = n, .enabled = ctr.LoggingActive, .grade = grade,
                                              .checks = checks.Select(Function(c) New With {.id = c.Id, .status = c.Status, .title = c.Title, .detail = c.Detail, .field = c.Field}).ToList()})
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return New OkObjectResult(New With {.itemsChecked = configured, .groups = groups})
    End Function

    ' Coverage of the configured alarms: which are analyzable, degraded or
    ' excluded, and why. Returns a compact summary plus the top rows that are
    ' not analyzable.
    Public Shared Function GetCoverage(ByVal session As WebRESTSession, ByVal top As Integer) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        ' Alarm databases each alarm can log to, with the filters that gate selection.
        Dim groups As New List(Of AlarmAnalyticsCoverage.GroupCoverage)
        Try
            Dim dbs() As String = AlarmDBs.GetDBNames()
            If dbs IsNot Nothing Then
                For Each n As String In dbs
                    Dim ctr As ClassAlarmDB = AlarmDBs.GetDB(n)
                    If ctr IsNot Nothing Then
                        ' One coverage group per database, carrying the filters that decide which
                        ' alarms it logs. A null AlarmGroups becomes an empty list, so Compute
                        ' never receives Nothing there.
                        groups.Add(New AlarmAnalyticsCoverage.GroupCoverage With {
                            .Name = n, .LoggingActive = ctr.LoggingActive, .LogToDB = ctr.LogToDB, .LogToCSV = ctr.LogToCSV,
                            .ActivateByTag = ctr.UseTagValueToActivateLogging,
                            .AlarmGroups = If(ctr.AlarmGroups Is Nothing, New List(Of String), ctr.AlarmGroups.ToList()),
                            .MinPriority = ctr.MinPriority, .MaxPriority = ctr.MaxPriority,
                            .IncludeActiveAlarm = ctr.IncludeActiveAlarm, .IncludeNotActiveAlarm = ctr.IncludeNotActiveAlarm,
                            .LogOneRecordPerAlarm = ctr.LogOneRecordPerAlarm,
                            .RemoveOldData = ctr.RemoveOldData, .RemoveOldDataDays = ctr.RemoveOldDataDays,
                            .IncludeByType = New Dictionary(Of String, Boolean)(StringComparer.Ordinal) From {
                                {"HiHi", ctr.IncludeHighHighAlarm}, {"Hi", ctr.IncludeHighAlarm}, {"Lo", ctr.IncludeLowAlarm},
                                {"LoLo", ctr.IncludeLowLowAlarm}, {"Dig", ctr.IncludeDigitalAlarm}, {"ROC", ctr.IncludeROCAlarm}}})
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Dim cov As AlarmAnalyticsCoverage.CoverageResult = AlarmAnalyticsCoverage.Compute(EnumerateConfiguredAlarms(session), groups)
        ' A top of zero or less means 500. Only non-analyzable alarms are listed, while total and
        ' the per-reason counts cover every alarm; capped compares the flagged count, not the
        ' total, with the cap.
        Dim cap As Integer = If(top > 0, top, 500)
        Dim flagged As List(Of AlarmAnalyticsCoverage.AlarmCoverage) = cov.Alarms.Where(Function(c) c.State <> "analyzable").ToList()
        Dim rows = flagged.Take(cap).Select(Function(c) New With {.alarmId = c.TagPath & "." & c.LimitType, .tag = c.TagPath, .limit = c.LimitType,
                                                                   .group = c.Group, .priority = c.Priority, .enabledByTag = c.EnabledByTag,
                                                                   .state = c.State, .reasons = c.Reasons, .coveredBy = c.CoveredBy}).ToList()
        Return New OkObjectResult(New With {.total = cov.Total, .analyzable = cov.Analyzable, .degraded = cov.Degraded, .excluded = cov.Excluded,
                                            .reasons = cov.Reasons.Select(Function(r) New With {.reason = r.Reason, .count = r.Count}).ToList(),
                                            .alarmsReturned = rows.Count, .capped = flagged.Count > cap, .alarms = rows})
    End Function

    ' Every configured alarm's conditions (HiHi/Hi/Lo/LoLo/Dig/ROC), one per enabled
    ' condition, with its group, priority and whether it is enabled by a tag. The
    ' enumeration asks OASTags for the current tag instances each request.
    Friend Shared Function EnumerateConfiguredAlarms(ByVal session As WebRESTSession) As List(Of AlarmAnalyticsCoverage.ConfiguredAlarm)
        Dim alarms As New List(Of AlarmAnalyticsCoverage.ConfiguredAlarm)
        Try
            ' A failure reading tags is swallowed and whatever was collected is returned, so
            ' callers cannot tell an empty project from a failed read.
            Dim tags() As ClassTag = OASTags.Tags_GetTags(session.Username, session.CryptPassword, "", True, False, False)
            If tags IsNot Nothing Then
                For Each t As ClassTag In tags
                    If t IsNot Nothing Then
                        Dim path As String = t.FullTagPath()
                        AddIfEnabled(alarms, path, "HiHi", t.HighHighAlarmLimit)
                        AddIfEnabled(alarms, path, "Hi", t.HighAlarmLimit)
                        AddIfEnabled(alarms, path, "Lo", t.LowAlarmLimit)
                        AddIfEnabled(alarms, path, "LoLo", t.LowLowAlarmLimit)
                        AddIfEnabled(alarms, path, "Dig", t.DigitalAlarmLimit)
                        AddIfEnabled(alarms, path, "ROC", t.ROCAlarmLimit)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return alarms
    End Function

    Private Shared Sub AddIfEnabled(ByVal list As List(Of AlarmAnalyticsCoverage.ConfiguredAlarm), ByVal path As String, ByVal limitType As String, ByVal p As ClassParameter)
        If p Is Nothing Then Return
        ' Example: AlarmEnable False with AlarmEnableWithTag True is added with EnabledByTag True.
        ' With both True it is added with EnabledByTag False, and with both False it is skipped.
        If p.AlarmEnable OrElse p.AlarmEnableWithTag Then
            list.Add(New AlarmAnalyticsCoverage.ConfiguredAlarm With {
                .TagPath = path, .LimitType = limitType, .Group = If(p.AlarmGroup, ""),
                .Priority = p.AlarmPriority, .EnabledByTag = p.AlarmEnableWithTag AndAlso Not p.AlarmEnable})
        End If
    End Sub

    Friend Shared Function GetAlarmGroupInventory(ByVal session As WebRESTSession) As IActionResult
        If session Is Nothing OrElse String.IsNullOrEmpty(session.Username) Then Return New UnauthorizedResult
        Try
            Dim members As New List(Of Object)
            Dim tags() As ClassTag = OASTags.Tags_GetTags(session.Username, session.CryptPassword, "", True, False, False)
            If tags IsNot Nothing Then
                For Each t As ClassTag In tags
                    If t IsNot Nothing Then
                        Dim path As String = t.FullTagPath()
                        AddGroupMember(members, path, "HiHi", t.HighHighAlarmLimit)
                        AddGroupMember(members, path, "Hi", t.HighAlarmLimit)
                        AddGroupMember(members, path, "Lo", t.LowAlarmLimit)
                        AddGroupMember(members, path, "LoLo", t.LowLowAlarmLimit)
                        AddGroupMember(members, path, "Dig", t.DigitalAlarmLimit)
                        AddGroupMember(members, path, "ROC", t.ROCAlarmLimit)
                    End If
                Next
            End If
            ' The ordinal sorted set returns names in ordinal order and drops duplicates.
            Dim names As New SortedSet(Of String)(StringComparer.Ordinal)
            Try
                Dim groupList() As String = OASAlarms.SecureGetAllAlarmGroups(session.Username, session.CryptPassword, False)
                ' Element 0 of the reply is a status, and only when it is Success are the
                ' remaining elements taken as group names, with empty ones skipped. A failure here
                ' leaves groupNames empty while the member list is still returned.
                If groupList IsNot Nothing AndAlso groupList.Length > 0 AndAlso groupList(0) = "Success" Then
                    For idx As Integer = 1 To groupList.Length - 1
                        If Not String.IsNullOrEmpty(groupList(idx)) Then names.Add(groupList(idx))
                    Next
                End If
            Catch ex As Exception
            End Try
            Return New OkObjectResult(New With {.status = "ok", .alarms = members, .groupNames = names.ToList()})
        Catch ex As Exception
            ' Only errors outside the group-name lookup reach here, and they produce HTTP 500 with
            ' the exception message.
            Return New ObjectResult(New With {.status = "Error", .message = ex.Message}) With {.StatusCode = 500}
        End Try
    End Function

    Private Shared Sub AddGroupMember(ByVal list As List(Of Object), ByVal path As String, ByVal limitType As String, ByVal p As ClassParameter)
        If p Is Nothing Then Return
        Dim grp As String = If(p.AlarmGroup, "")
        ' Unlike AddIfEnabled, this still lists a disabled condition when it has a group, so group
        ' membership shows even for alarms that are off.
        If p.AlarmEnable OrElse p.AlarmEnableWithTag OrElse Not String.IsNullOrEmpty(grp) Then
            list.Add(New With {.tag = path, .limit = limitType, .group = grp, .priority = p.AlarmPriority,
                               .enabled = p.AlarmEnable, .enabledByTag = p.AlarmEnableWithTag AndAlso Not p.AlarmEnable})
        End If
    End Sub

    ''' <summary>
    ''' The one helper for shelf keys in the form tag.limit. InspectCondition and
    ''' BuildShelvesSnapshot build the same string inline, so all three must change together.
    ''' </summary>
    Friend Shared Function ShelfKey(ByVal tag As String, ByVal limit As String) As String
        Return tag & "." & limit
    End Function

    ''' <summary>
    ''' Loads the shelves file once per process. The flag is set only after a complete load, so a
    ''' load that throws keeps none of its records and is retried on the next call. A record
    ''' without a tag or limit is skipped, and a later duplicate key overwrites an earlier one.
    ''' Loaded records do not replace shelves already held in memory.
    ''' </summary>
    Private Shared Sub EnsureShelvesLoaded()
        SyncLock _shelfLock
            If _shelvesHydrated Then Exit Sub
            Try
                ' With the retained file disabled nothing is loaded, but the flag is still set, so
                ' shelves stay in memory only and the file is not checked again.
                If OASRetainShelves.EnableRetainShelvesFile Then
                    Dim loaded As New Dictionary(Of String, ShelfEntry)(StringComparer.Ordinal)
                    For Each r In OASRetainShelves.LoadShelves()
                        If r Is Nothing OrElse String.IsNullOrEmpty(r.Tag) OrElse String.IsNullOrEmpty(r.Limit) Then Continue For
                        loaded(ShelfKey(r.Tag, r.Limit)) = New ShelfEntry With {
                            .Tag = r.Tag, .Limit = r.Limit, .ByUser = r.ByUser, .Reason = r.Reason,
                            .StartUtc = New DateTime(r.StartUtcTicks, DateTimeKind.Utc), .EndUtc = New DateTime(r.EndUtcTicks, DateTimeKind.Utc)}
                    Next
                    ' Entries added in memory before this load win over file records with the same
                    ' key.
                    For Each kv In loaded
                        If Not _shelves.ContainsKey(kv.Key) Then _shelves(kv.Key) = kv.Value
                    Next
                End If
                _shelvesHydrated = True
            Catch
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The lock is held while copying the entries and writing the file, and nothing is written
    ''' until the file has been loaded. Exceptions from SaveShelves are not caught here.
    ''' </summary>
    Private Shared Sub PersistShelves()
        If Not OASRetainShelves.EnableRetainShelvesFile Then Exit Sub
        EnsureShelvesLoaded()
        Dim recs As New List(Of OASRetainShelves.ShelfRecord)()
        SyncLock _shelfLock
            ' Rechecked under the lock because writing after a failed load would replace the file
            ' with only the in-memory entries.
            If Not _shelvesHydrated Then Exit Sub
            For Each e In _shelves.Values
                recs.Add(New OASRetainShelves.ShelfRecord With {
                    .Tag = e.Tag, .Limit = e.Limit, .ByUser = e.ByUser, .Reason = e.Reason,
                    .StartUtcTicks = e.StartUtc.Ticks, .EndUtcTicks = e.EndUtc.Ticks})
            Next
            OASRetainShelves.SaveShelves(recs)
        End SyncLock
    End Sub

    ' Snapshot of shelves, keyed "tag.limit", for the suppression
    ' inventory flag. Expiry/cleanup happens in ReapExpiredShelves.
    Friend Shared Function ActiveShelves() As Dictionary(Of String, ShelfEntry)
        EnsureShelvesLoaded()
        SyncLock _shelfLock
            ' Returns a copy so callers can iterate without the lock and are unaffected by later
            ' shelve or unshelve calls; the ShelfEntry objects themselves are the same instances
            ' as in the map.
            Return New Dictionary(Of String, ShelfEntry)(_shelves, StringComparer.Ordinal)
        End SyncLock
    End Function


#End Region

End Class

End Namespace
