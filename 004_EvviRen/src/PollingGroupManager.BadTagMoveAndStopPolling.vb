' Drains a queue of failing tags, moving each one out of the polling groups and into the bad tag
' manager, and stops every polling group on shutdown. Each queued entry holds the tag name, its
' original polling rate and the error message. The processor snapshots the groups, records the
' tag's original request (found in a group or inferred), removes the tag from all groups
' concurrently, then registers it as bad and drops its quality tracking. StopAllPolling stops
' running groups in parallel from a snapshot, or stops them one key at a time if the snapshot
' throws.
Imports System.Collections.Concurrent
Imports System.Threading

Partial Public Class PollingGroupManager
    Implements IDisposable

    ' ========== BAD TAG MOVE PROCESSING ==========

    Private Async Function ProcessBadTagMoveQueue() As Task
        Try
            ' The loop ends as soon as the queue is seen empty. If TryDequeue loses an item to
            ' another consumer, the iteration just falls through to the pause check.
            While Not _badTagMoveQueue.IsEmpty
                Dim moveData As Tuple(Of String, Integer, String) = Nothing

                ' Tuple order is Item1 tag name, Item2 original polling rate, Item3 error message.
                If _badTagMoveQueue.TryDequeue(moveData) Then
                    Dim tagName As String = moveData.Item1
                    Dim originalPollingRate As Integer = moveData.Item2
                    Dim errorMessage As String = moveData.Item3

                    Try
                        RaiseEvent Warning($"Moving tag {tagName} to bad tag recovery: {errorMessage}")

                        ' Get tag info from one of the polling groups that has it
                        Dim tagInfo As TagRequest = Nothing
                        Dim groupsCopy As List(Of PollingGroup)

                        Try
                            ' The same snapshot serves both the lookup and the removal. If taking
                            ' it throws, the already dequeued entry is dropped after the warning
                            ' and never reaches the bad tag manager.
                            groupsCopy = _pollingGroups.Values.ToList()
                        Catch ex As InvalidOperationException
                            RaiseEvent Warning($"Collection modified while moving tag {tagName} to bad tag manager")
                            Continue While
                        End Try

                        For Each group In groupsCopy
                            Try
                                ' Use the public method to get tag info
                                Dim existingTagInfo = group.GetTagInfo(tagName)
                                If existingTagInfo IsNot Nothing Then
                                    tagInfo = existingTagInfo
                                    ' The first group that returns info wins. TryAdd keeps any
                                    ' entry already stored for this tag, so a repeated move does
                                    ' not overwrite the recorded original.
                                    _originalTagInfo.TryAdd(tagName, tagInfo)
                                    RaiseEvent Info($"Stored original info for {tagName}: {tagInfo.DataType}, {tagInfo.PollingRate}ms")
                                    Exit For
                                End If
                            Catch ex As Exception
                                ' Continue checking other groups
                            End Try
                        Next

                        ' For example, a tag in no group, queued with rate 1000, becomes
                        ' TagRequest(tagName, inferredType, 1000) and is stored as its original.
                        If tagInfo Is Nothing Then
                            ' Fallback: infer data type and use provided polling rate
                            Dim inferredDataType As PlcDataType = InferDataTypeFromTagName(tagName)
                            tagInfo = New TagRequest(tagName, inferredDataType, originalPollingRate)
                            _originalTagInfo.TryAdd(tagName, tagInfo)
                            RaiseEvent Warning($"Could not find original tag info for {tagName}, using inferred: {inferredDataType}, {originalPollingRate}ms")
                        End If

                        ' Remove tag from ALL polling groups that contain it
                        Dim removeTasks As New List(Of Task(Of Boolean))
                        For Each group In groupsCopy
                            ' Removal is attempted on every group in the snapshot, not only the
                            ' one that supplied the info, and all attempts run concurrently.
                            removeTasks.Add(RemoveTagSafely(group, tagName))
                        Next

                        ' Wait for removal attempts
                        Try
                            ' RemoveTagSafely turns exceptions into False, so the results are
                            ' plain booleans. Any True means at least one group held the tag.
                            Dim removeResults = Await Task.WhenAll(removeTasks)
                            If removeResults.Any(Function(result) result) Then
                                RaiseEvent Info($"Removed tag {tagName} from polling group")
                            Else
                                RaiseEvent Warning($"Tag {tagName} was not found in any polling group")
                            End If
                        Catch ex As Exception
                            RaiseEvent [Error]($"Error during tag removal operations: {ex.Message}", ex)
                        End Try

                        ' Always add to bad tag manager regardless of removal success
                        _badTagManager.AddBadTag(tagName, errorMessage)
                        _qualityTracker.RemoveTag(tagName) ' Stop tracking quality for bad tag
                        ' Raised even when removal failed or found nothing, because registration
                        ' above does not depend on removal.
                        RaiseEvent BadTagDetected(tagName, errorMessage)

                    Catch ex As Exception
                        ' An exception here skips registration for this tag only; the loop carries
                        ' on with the next entry.
                        RaiseEvent [Error]($"Exception moving tag {tagName} to bad tag manager: {ex.Message}", ex)
                    End Try
                End If

                ' Brief pause between moves to avoid overwhelming the system
                If Not _badTagMoveQueue.IsEmpty Then
                    ' The 1 ms yield happens only when more entries are waiting.
                    Await Task.Delay(1)
                End If
            End While

        Finally
            ' Running in Finally, the reset to 0 happens on every exit path, including an escaping
            ' exception.
            Interlocked.Exchange(_moveProcessorRunning, 0)
        End Try
    End Function

    Private Async Function RemoveTagSafely(group As PollingGroup, tagName As String) As Task(Of Boolean)
        Try
            ' Returns the group's own result; a throw becomes False plus an Error event, so one
            ' failing group cannot fault the WhenAll above.
            Return Await group.RemoveTag(tagName)
        Catch ex As Exception
            RaiseEvent [Error]($"Error removing tag {tagName} from group {group.PollingRate}ms: {ex.Message}", ex)
            Return False
        End Try
    End Function

    ' ========== PUBLIC MANAGEMENT METHODS ==========

    Public Async Function StopAllPolling() As Task
        Try
            ' Once disposed, it returns without raising any event.
            If _disposed Then Return

            RaiseEvent Info("🛑 Stopping all polling groups...")

            ' Take a snapshot of current groups to avoid collection modification during enumeration
            Dim groupsToStop As List(Of PollingGroup)
            Dim shouldUseIndividual As Boolean = False

            Try
                groupsToStop = _pollingGroups.Values.ToList()
            Catch ex As InvalidOperationException
                ' Collection was modified during ToList(), fall back to individual stops
                RaiseEvent Warning("Collection modified during stop operation - using individual approach")
                shouldUseIndividual = True
            End Try

            If shouldUseIndividual Then
                Await StopPollingGroupsIndividually()
                Return
            End If

            ' Parallel stop of all running groups
            Dim stopTasks As New List(Of Task)

            For Each group In groupsToStop
                Try
                    ' Only non-null running groups are stopped. The count reported at the end
                    ' still uses the whole snapshot: with 3 groups and 1 running, it says 3.
                    If group IsNot Nothing AndAlso group.IsRunning Then
                        stopTasks.Add(StopSingleGroupSafely(group))
                    End If
                Catch ex As Exception
                    RaiseEvent [Error]($"Error initiating stop for group: {ex.Message}", ex)
                End Try
            Next

            ' Wait for all stops to ensure clean shutdown
            If stopTasks.Count > 0 Then
                Try
                    ' StopSingleGroupSafely catches its own exceptions, so this catch is only a
                    ' backstop.
                    Await Task.WhenAll(stopTasks).ConfigureAwait(False)
                Catch ex As Exception
                    RaiseEvent [Error]($"Some groups failed to stop cleanly: {ex.Message}", ex)
                End Try
            End If

            RaiseEvent Info($"✅ Stopped {groupsToStop.Count} polling groups")

        Catch ex As Exception
            RaiseEvent [Error]($"Error in StopAllPolling: {ex.Message}", ex)
        End Try
    End Function

    Private Async Function StopSingleGroupSafely(group As PollingGroup) As Task
        Try
            ' Cancellation is reported as a warning; any other exception is reported as an error.
            Await group.StopPolling()
        Catch ex As OperationCanceledException
            RaiseEvent Warning($"Group {group.PollingRate}ms stop operation was cancelled")
        Catch ex As Exception
            RaiseEvent [Error]($"Error stopping group {group.PollingRate}ms: {ex.Message}", ex)
        End Try
    End Function

    Private Async Function StopPollingGroupsIndividually() As Task
        ' Fallback method when collections are modified during enumeration
        Try
            Dim groupIds As List(Of Integer)
            Try
                ' Only keys are snapshotted here. If even this fails, the method returns silently
                ' with nothing stopped.
                groupIds = _pollingGroups.Keys.ToList()
            Catch ex As Exception
                Return
            End Try

            For Each groupId In groupIds
                Try
                    Dim group As PollingGroup = Nothing
                    ' Re-reading by key skips groups removed since the snapshot. Unlike the
                    ' parallel path, groups are stopped one after another without checking
                    ' IsRunning.
                    If _pollingGroups.TryGetValue(groupId, group) AndAlso group IsNot Nothing Then
                        Await StopSingleGroupSafely(group)
                    End If
                Catch ex As Exception
                    RaiseEvent [Error]($"Error stopping group {groupId}: {ex.Message}", ex)
                End Try
            Next
        Catch ex As Exception
            RaiseEvent [Error]($"Error in individual stop approach: {ex.Message}", ex)
        End Try
    End Function

End Class
