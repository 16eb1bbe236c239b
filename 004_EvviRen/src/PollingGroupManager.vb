' Admits tags into rate-keyed polling groups and clears them again. AddTags sorts the requests and
' runs a preflight. It routes invalid tags to the bad-tag tracker and records admissible requests
' in _originalTagInfo. It then commits them in chunks per polling rate, starting each group's
' polling when needed. ClearAllTags stops polling, empties every group from a snapshot of
' _pollingGroups, restarts the groups one at a time and resets throttling telemetry. If taking the
' snapshot throws InvalidOperationException, it hands off to ClearTagsIndividually.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks

Partial Public Class PollingGroupManager
    Implements IDisposable

    Public Async Function AddTags(tagRequests As List(Of TagRequest)) As Task(Of BulkAdmissionResult)
        RaiseInfoEvent($"[Manager] AddTags request for {tagRequests.Count} tags")

        ' --- 1) PRE-FLIGHT REACHABILITY CHECK ---
        Dim sortedTags = SortTagsForBulkReading(tagRequests)
        ' The preflight is passed CancellationToken.None, so this call cannot be cancelled from
        ' outside.
        Dim admissionResult = Await _tagAdmissionEngine.PreflightAsync(sortedTags, CancellationToken.None)
        RaiseInfoEvent($"[Manager] Admission Result: {admissionResult.Summary()}")

        ' --- 2) HANDLE INVALID TAGS ---
        If admissionResult.Invalid.Count > 0 Then
            ' While recovery is suspended, invalid tags are not stored anywhere; the event carries
            ' only their count.
            If _badTagManager.IsRecoverySuspended Then
                RaiseEvent InvalidTagsDiscarded(admissionResult.Invalid.Count, "Circuit breaker is open. No new invalid tags will be tracked.")
            Else
                ' The Invalid pairs are copied into a new dictionary before being handed to the
                ' bad-tag tracker.
                _badTagManager.AddBadTags(admissionResult.Invalid.ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value))
            End If
        End If

        If admissionResult.Suspect.Count > 0 Then
            ' Suspect tags are only logged here; this method does nothing else with them.
            RaiseInfoEvent($"[Manager] {admissionResult.Suspect.Count} tags were marked as suspect and will be deferred.")
        End If

        ' --- 3) STORE ORIGINAL TAG INFO for reconnection ---
        Dim admissibleTags = sortedTags.Where(Function(t) admissionResult.Admissible.Contains(t.TagName)).ToList()
        For Each tagReq In admissibleTags
            ' TryAdd leaves an existing entry untouched, so the first request stored for a tag
            ' name is the one kept.
            _originalTagInfo.TryAdd(tagReq.TagName, tagReq)
        Next
        If admissibleTags.Count = 0 Then
            RaiseEvent Warning("WARN: No admissible tags to add after validation.")
            ' On this early return BulkAdmissionCompleted is not raised, although the admission
            ' result is still returned.
            Return admissionResult ' Return early
        End If

        ' --- 4) COMMIT ADMISSIBLE TAGS IN BULK, PER RATE GROUP ---
        Dim totalCommitted = 0
        ' GroupBy keeps the sorted order inside each rate, so every chunk holds consecutive sorted
        ' tags.
        Dim groupedByRate = admissibleTags.GroupBy(Function(t) t.PollingRate)

        For Each rateGroup In groupedByRate
            Dim pollingRate = rateGroup.Key
            Dim tagsInRate = rateGroup.ToList()

            ' Divide the tags for this rate into optimally sized chunks for each PollingGroup
            For chunkStartIndex As Integer = 0 To tagsInRate.Count - 1 Step _optimalTagsPerGroup
                Dim chunk = tagsInRate.Skip(chunkStartIndex).Take(_optimalTagsPerGroup).ToList()

                ' Get or create ONE polling group to handle this chunk
                Dim pollingGroup = GetOrCreatePollingGroup(pollingRate)

                ' Add the entire chunk in a atomic bulk operation
                Dim committed = Await AddTagsToGroup(pollingGroup, chunk)
                ' AddTagsToGroup returns a committed count that can differ from the chunk size;
                ' the total is used only in the final log line.
                totalCommitted += committed

                ' Start polling if not already started
                If Not pollingGroup.IsRunning Then
                    ' The running check is repeated for every chunk, so a group returned again for
                    ' a later chunk is not started twice.
                    Await pollingGroup.StartPolling()
                    RaiseInfoEvent($"[Manager] Started polling for group {pollingRate}ms (Key: {pollingGroup.GetHashCode()})")
                End If
            Next
        Next

        ' Raised once, after every rate group has been committed.
        RaiseEvent BulkAdmissionCompleted(admissionResult)
        RaiseInfoEvent($"[Manager] Bulk admission complete: {admissionResult.Summary()} Committed={totalCommitted}")

        Return admissionResult
    End Function


    Private Async Function AddTagsStandard(tagRequests As List(Of TagRequest)) As Task(Of Boolean)
        Try
            RaiseInfoEvent($"Adding {tagRequests.Count} tags (standard path)")
            ' Task.Run moves DoActualTagAddition onto the thread pool. Its exceptions come back
            ' through Await and are caught below, which turns them into False.
            Return Await Task.Run(Function() DoActualTagAddition(tagRequests))
        Catch ex As Exception
            RaiseEvent [Error]($"AddTagsStandard failed: {ex.Message}", ex)
            Return False
        End Try
    End Function


    Public Async Function ClearAllTags() As Task(Of Integer)
        Try
            RaiseInfoEvent("🧹 Clearing all tags from polling groups...")

            Dim clearedCount As Integer = 0

            ' STEP 1: Stop all polling first to prevent interference
            Await StopAllPolling()

            ' STEP 2: Clear tags from each group (without stopping polling)
            Dim groupsToProcess As List(Of PollingGroup) = Nothing
            ' Set only when snapshotting _pollingGroups throws; it routes the work to
            ' ClearTagsIndividually.
            Dim useIndividualApproach As Boolean = False

            Try
                ' ToList takes a fixed snapshot, so both later loops walk the same list even if
                ' _pollingGroups changes.
                groupsToProcess = _pollingGroups.Values.ToList()
            Catch ex As InvalidOperationException
                ' Collection was modified during enumeration - use individual approach
                RaiseEvent Warning("Collection modified during clear operation - using individual approach")
                useIndividualApproach = True
            End Try

            If useIndividualApproach Then
                ' The fallback path returns directly, so it skips the restart loop and the
                ' telemetry reset below.
                Dim clearResult = Await ClearTagsIndividually()
                Return clearResult
            End If

            ' Clear tags from each group
            For Each group In groupsToProcess
                Try
                    If group IsNot Nothing Then
                        ' The count is read before clearing, so it reflects the tags that were
                        ' actually removed.
                        Dim groupTagCount = group.TagCount
                        group.ClearAllTags()
                        clearedCount += groupTagCount

                        RaiseInfoEvent($"Cleared {groupTagCount} tags from group {group.PollingRate}ms")
                    End If
                Catch ex As Exception
                    ' A failure in one group is reported, and the loop moves on to the next group.
                    RaiseEvent [Error]($"Error clearing tags from group: {ex.Message}", ex)
                End Try
            Next

            ' STEP 3: Restart polling groups to keep them warm and responsive
            ' Stagger the restart to avoid "thundering herd" connection storms
            For Each group In groupsToProcess
                Try
                    Dim pollingRate = If(group?.PollingRate, 0)
                    If group IsNot Nothing AndAlso Not group.IsRunning Then
                        Await group.StartPolling()
                        RaiseInfoEvent($"♻️ Restarted empty polling group: {pollingRate}ms")
                        ' The delay follows only a group that was actually restarted, so groups
                        ' that are already running add no wait.
                        Await Task.Delay(_groupStartupStaggerMs) ' Use configurable stagger delay
                    End If
                Catch ex As Exception
                    RaiseEvent Warning($"Error restarting empty group {If(group?.PollingRate, 0)}ms: {ex.Message}")
                End Try
            Next

            ' Reset adaptive throttling telemetry after clearing all tags to avoid inflated error rates
            Try
                ' The null-conditional skips the reset when no adaptive throttling instance
                ' exists.
                _adaptiveThrottling?.ResetTelemetry()
            Catch ex As Exception
                RaiseEvent Warning($"ResetTelemetry after ClearAllTags failed: {ex.Message}")
            End Try

            RaiseInfoEvent($"✅ Successfully cleared {clearedCount} tags - polling groups preserved for reuse")
            Return clearedCount

        Catch ex As Exception
            RaiseEvent [Error]($"Error in ClearAllTags: {ex.Message}", ex)
            ' Any failure outside the per-group handlers returns 0, even if some groups were
            ' already cleared.
            Return 0
        End Try
    End Function


    Private Async Function ClearTagsIndividually() As Task(Of Integer)
        Try
            Dim clearedCount As Integer = 0
            Dim groupKeys As List(Of Integer)

            Try
                groupKeys = _pollingGroups.Keys.ToList()
            Catch ex As Exception
                ' If the key snapshot fails, nothing is cleared and 0 is returned without raising
                ' an event.
                Return 0
            End Try

            For Each groupKey In groupKeys
                Try
                    Dim pollingGroup As PollingGroup = Nothing
                    ' TryGetValue handles keys removed after the snapshot; those groups are
                    ' skipped instead of throwing.
                    If _pollingGroups.TryGetValue(groupKey, pollingGroup) AndAlso pollingGroup IsNot Nothing Then
                        Dim groupTagCount = pollingGroup.TagCount
                        pollingGroup.ClearAllTags()
                        clearedCount += groupTagCount
                    End If
                Catch ex As Exception
                    RaiseEvent [Error]($"Error clearing group {groupKey}: {ex.Message}", ex)
                End Try
            Next

            Return clearedCount

        Catch ex As Exception
            RaiseEvent [Error]($"Error in individual clear approach: {ex.Message}", ex)
            Return 0
        End Try
    End Function

End Class
