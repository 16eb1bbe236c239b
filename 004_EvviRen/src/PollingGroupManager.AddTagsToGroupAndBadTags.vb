Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Threading
Imports System.Collections.ObjectModel
Imports System.Text.RegularExpressions
Imports System.Windows.Threading
Imports System.IO

Partial Public Class PollingGroupManager

    Implements IDisposable

    Private Async Function AddTagsToGroup(pollingGroup As PollingGroup, tags As List(Of TagRequest)) As Task(Of Integer)
        Dim successCount As Integer = 0

        Try
            ' Suppress info events during large batch operations
            Dim originalSequentialSetting = pollingGroup.InfoEventsEnabled
            ' Only batches above 20 tags turn info events off. The restore below uses the same
            ' test, so smaller batches never touch the setting.
            If tags.Count > 20 Then
                pollingGroup.InfoEventsEnabled = False
            End If

            Try
                For Each tag As TagRequest In tags
                    Try
                        ' Each tag has its own Try, so one failing tag does not stop the batch.
                        ' With 30 tags and 2 throwing, the summary reads 28/30.
                        Dim success As Boolean = Await pollingGroup.AddTag(tag)
                        If success Then
                            successCount += 1
                            ' Quality is set to Good only when AddTag reports success.
                            _qualityTracker.AssessTagQuality(tag.TagName, True, TagQualityLevel.Good)
                        End If
                    Catch ex As Exception
                        RaiseEvent [Error]($"Error adding tag {tag.TagName}: {ex.Message}", ex)
                        Continue For
                    End Try

                Next

            Finally
                ' Always restore the info events setting
                If tags.Count > 20 Then
                    pollingGroup.InfoEventsEnabled = originalSequentialSetting
                End If
            End Try

            ' Final completion
            RaiseInfoEvent($"✅ Added {successCount}/{tags.Count} tags to PollingGroup {pollingGroup.PollingRate}ms")

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in AddTagsToGroup: {ex.Message}", ex)
        End Try

        ' If the outer Catch runs, the tags added before the failure are still counted in this
        ' result.
        Return successCount
    End Function

    Private Async Sub OnPersistentTagFailure(tagName As String, reason As String, failureCount As Integer)
        Try
            RaiseEvent Warning($"Persistent CIP failure detected for {tagName}: {reason} (failure #{failureCount})")

            ' Check connection state before quarantining tags
            ' Don't quarantine tags when connection is down - treat as connection issue
            Dim isConnected As Boolean = True
            Try
                ' All three must hold for the link to count as up. An exception while reading the
                ' state counts as down.
                isConnected = (_channel IsNot Nothing AndAlso _channel.IsConnected AndAlso _connectionHealthy)
            Catch
                isConnected = False
            End Try

            ' Don't quarantine tags when the underlying connection is down
            If Not isConnected Then
                RaiseEvent Debug($"Skipping quarantine for {tagName} because connection is down")
                ' A failure while the link is down is treated as a connection issue, so the tag
                ' stays in its groups.
                Return
            End If

            ' Move the tag to the bad tag manager for automated recovery
            Await MoveToBadTagManager(tagName, 1000, $"Persistent CIP failures: {reason}")
        Catch ex As Exception
            RaiseEvent [Error]($"Error handling persistent failure for {tagName}: {ex.Message}", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Move tag to bad tag manager using thread-safe channel
    ''' </summary>
    Private Async Function MoveToBadTagManager(tagName As String, originalPollingRate As Integer, reason As String) As Task
        ' Only queues the request. The tag stays in its polling groups until the queued entry is
        ' processed.
        _pendingBadTags.Add(Tuple.Create(tagName, originalPollingRate, reason))
    End Function

    ''' <summary>
    ''' Same steps as ProcessSingleBadTag but raises no events and ignores every exception. Tags
    ''' already in _deletedTags are skipped.
    ''' </summary>
    Private Async Function ProcessSingleBadTagSilently(tagName As String, originalPollingRate As Integer, reason As String) As Task
        Try
            ' Store original tag info for recovery - SILENT VERSION (no NULL writes)
            If Not _deletedTags.ContainsKey(tagName) Then
                ' Find original tag info from groups before moving
                Dim originalTagRequest As TagRequest = Nothing
                ' The groups are copied to a list, so the loops below work on a fixed set of
                ' groups.
                Dim currentGroups = _pollingGroups.Values.ToList()

                For Each group In currentGroups
                    Dim tagInfo = group.GetTagInfo(tagName)
                    If tagInfo IsNot Nothing Then
                        originalTagRequest = tagInfo
                        ' TryAdd keeps any info already stored for this tag. The first group that
                        ' knows the tag supplies it.
                        _originalTagInfo.TryAdd(tagName, originalTagRequest)
                        Exit For
                    End If
                Next

                ' If we couldn't find original info, create a basic one
                If originalTagRequest Is Nothing Then
                    ' Fallback when no group knows the tag. The data type is inferred from the
                    ' name, and the polling rate comes from the caller.
                    Dim dataType = InferDataTypeFromTagName(tagName)
                    originalTagRequest = New TagRequest(tagName, dataType, originalPollingRate)
                    _originalTagInfo.TryAdd(tagName, originalTagRequest)
                End If

                ' *** SILENT REMOVAL: Remove tag from ALL polling groups WITHOUT writing NULL to PLC ***
                For Each group In currentGroups
                    ' The tag is removed from every group, not only the one that supplied its
                    ' info.
                    Await RemoveTagSafely(group, tagName) ' Use enhanced method WITHOUT NULL write
                Next

                ' *** SILENT BAD TAG HANDLING: Add to bad tag manager WITHOUT GUI logging or PLC interaction ***
                _badTagManager.AddBadTag(tagName, reason)

                ' *** SILENT QUALITY TRACKER REMOVAL ***
                _qualityTracker.RemoveTag(tagName)
            End If

        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Process individual bad tags using thread-safe channel
    ''' </summary>
    Private Async Function ProcessSingleBadTag(tagName As String, originalPollingRate As Integer, reason As String) As Task

        ' Ensure the TagRequest objects are properly stored for recovery.
        If Not _deletedTags.ContainsKey(tagName) Then

            Try

                RaiseEvent Warning($"Moving tag {tagName} to bad tag recovery: {reason}")

                ' Find original tag info from groups before moving
                Dim originalTagRequest As TagRequest = Nothing
                Dim currentGroups As List(Of PollingGroup)

                Try
                    ' If the group collection changes during the copy, the whole move is abandoned
                    ' and the tag stays where it is.
                    currentGroups = _pollingGroups.Values.ToList()
                Catch ex As InvalidOperationException
                    RaiseEvent Warning($"Collection modified while moving tag {tagName} to bad tag manager")
                    Return
                End Try

                For Each group As PollingGroup In currentGroups
                    Try
                        Dim tagInfo = group.GetTagInfo(tagName)
                        If tagInfo IsNot Nothing Then
                            originalTagRequest = tagInfo
                            _originalTagInfo.TryAdd(tagName, originalTagRequest)
                            RaiseEvent Info($"Stored original info for {tagName}: {originalTagRequest.DataType}, {originalTagRequest.PollingRate}ms")
                            Exit For
                        End If
                    Catch ex As Exception
                        ' A group that throws on lookup is skipped, and the search goes on with
                        ' the next group.
                        Continue For
                    End Try

                Next

                ' If we couldn't find original info, create a basic one
                If originalTagRequest Is Nothing Then

                    Dim dataType As PlcDataType = InferDataTypeFromTagName(tagName)

                    originalTagRequest = New TagRequest(tagName, dataType, originalPollingRate)
                    _originalTagInfo.TryAdd(tagName, originalTagRequest)
                    RaiseEvent Warning($"Could not find original tag info for {tagName}, using inferred: {dataType}, {originalPollingRate}ms")

                End If

                ' Remove the tag from all polling groups - no NULL conversions.
                Dim removalTasks As New List(Of Task(Of Boolean))

                ' Removals from all groups are started together and awaited as one.
                For Each group In currentGroups
                    ' Use the enhanced RemoveTagSafely method without NULL write
                    removalTasks.Add(RemoveTagSafely(group, tagName))
                Next

                Dim removalResults() As Boolean
                Try
                    removalResults = Await Task.WhenAll(removalTasks)

                    ' True when at least one group actually held the tag.
                    If removalResults.Any(Function(result) result) Then
                        RaiseEvent Info($"Removed tag {tagName} from polling group")
                    Else
                        RaiseEvent Warning($"Tag {tagName} was not found in any polling group")
                    End If
                Catch ex As Exception
                    ' Even after a removal error, the tag is still handed to the bad tag manager
                    ' and dropped from the quality tracker.
                    RaiseEvent [Error]($"Error during tag removal operations: {ex.Message}", ex)
                End Try

                ' Do not clear the tag data - keep bad tags out of the issue log.

                ' Add to bad tag manager
                _badTagManager.AddBadTag(tagName, reason)

                ' Remove from quality tracker
                _qualityTracker.RemoveTag(tagName)

                ' Raise event to update GUI
                RaiseEvent BadTagDetected(tagName, reason)

            Catch ex As Exception
                RaiseEvent [Error]($"Exception moving tag {tagName} to bad tag manager: {ex.Message}", ex)
            End Try

        End If

    End Function

End Class
