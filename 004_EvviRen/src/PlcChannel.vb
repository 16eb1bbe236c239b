Imports System.Collections.Concurrent
Imports System.Threading

''' <summary>
''' Represents a PLC channel with multiple polling groups keyed by polling rate.
''' Tracks connection health and reconnects automatically after a connection loss.
''' </summary>
Public Class PlcChannel
    Implements IPlcChannel

    Private _config As PlcConnectionConfig
    Private _isConnected As Boolean = False

    ''' <summary>
    ''' There is one group per distinct polling rate. AddTag creates a group on first use of a
    ''' rate.
    ''' </summary>
    Private ReadOnly _pollingGroups As ConcurrentDictionary(Of Integer, IPollingGroup)

    ' Concurrency semaphore shared by all polling groups of this channel.
    ' Capacity follows the MaxConcurrency of the applied BulkSizeLimits.
    Private _pollSemaphore As New SemaphoreSlim(8, 8)
    ''' <summary>
    ''' This must always equal the capacity of _pollSemaphore. ApplyLimitsToAllGroups compares
    ''' against it to decide whether to recreate the semaphore.
    ''' </summary>
    Private _pollSemaphoreCap As Integer = 8

    ' Health / resilience tracking
    Private _lastSuccessfulResponse As DateTime = DateTime.UtcNow
    Private _consecutiveTimeouts As Integer = 0
    ''' <summary>
    ''' This is the number of consecutive failed health reports that marks the connection as
    ''' lost.
    ''' </summary>
    Private ReadOnly _connectionLossThreshold As Integer = 3
    Private _connectionLossDetected As Boolean = False

    ' Automatic reconnection fields
    Private _isReconnecting As Boolean = False
    Private _reconnectionTimer As Timer
    Private _reconnectionAttempts As Integer = 0
    Private _reconnectionInProgress As Integer = 0
    ''' <summary>
    ''' This guards all health and reconnection state. StartReconnectionTimer and
    ''' StopReconnectionTimer re-acquire it from callers that already hold it.
    ''' </summary>
    Private ReadOnly _lockObject As New Object()
    Private _hasEverConnected As Boolean = False

    ''' <summary>Fires with a batch of tag values read by a polling group.</summary>
    Public Event TagValuesBatchUpdated As IPlcChannel.TagValuesBatchUpdatedEventHandler Implements IPlcChannel.TagValuesBatchUpdated
    ''' <summary>Fires when the quality of a tag changes.</summary>
    Public Event TagQualityChanged As IPlcChannel.TagQualityChangedEventHandler Implements IPlcChannel.TagQualityChanged
    ''' <summary>Fires with the quality summary of a polling group's batch.</summary>
    Public Event BatchQualitySummary As IPlcChannel.BatchQualitySummaryEventHandler Implements IPlcChannel.BatchQualitySummary
    ''' <summary>Connection loss event with timeout information.</summary>
    Public Event ConnectionLost As IPlcChannel.ConnectionLostEventHandler Implements IPlcChannel.ConnectionLost
    ''' <summary>Reconnection attempt events.</summary>
    Public Event ReconnectionAttempt As IPlcChannel.ReconnectionAttemptEventHandler Implements IPlcChannel.ReconnectionAttempt
    ''' <summary>Connection restored event.</summary>
    Public Event ConnectionRestored As IPlcChannel.ConnectionRestoredEventHandler Implements IPlcChannel.ConnectionRestored

    Public Event Info(message As String)
    Public Event Warning(message As String)
    Public Event [Error](message As String, ex As Exception)

    Public Sub New(config As PlcConnectionConfig)
        _config = config
        _pollingGroups = New ConcurrentDictionary(Of Integer, IPollingGroup)
        ' The timer is created disarmed, with infinite due time and period. Only
        ' StartReconnectionTimer arms it.
        _reconnectionTimer = New Timer(AddressOf OnReconnectionTimer, Nothing, Timeout.Infinite, Timeout.Infinite)

        ' Log the startup bulk size limits
        ApplyConfigurationBasedOptimization()

        RaiseEvent Info($"PlcChannel created with ReconnectTime: {_config.ReconnectTime}ms")
    End Sub

    ''' <summary>
    ''' Called by polling groups when they successfully read tags or experience timeouts.
    ''' Tracks connection health and detects when connection is lost.
    ''' </summary>
    Public Sub ReportConnectionHealth(isHealthy As Boolean, source As String) Implements IPlcChannel.ReportConnectionHealth
        Try
            SyncLock _lockObject
                If isHealthy Then
                    ' After a connection loss, verify with a UDP probe before declaring
                    ' the connection restored.
                    If _connectionLossDetected Then
                        Dim probeResult As PlcConnectionProbe.ProbeResult
                        Try
                            ' This probe runs while _lockObject is held, so every other health
                            ' report, ForceConnectionLost and timer start or stop waits until
                            ' it returns. The timeout argument is 3000.
                            probeResult = PlcConnectionProbe.Probe(_config.IpAddress, 3000)
                        Catch
                            ' A throwing probe must not escape the lock. The check below then
                            ' decides using a default-constructed result.
                            probeResult = New PlcConnectionProbe.ProbeResult()
                        End Try

                        If Not probeResult.IsAlive Then
                            ' The probe confirms the PLC is still unreachable.
                            ' Do NOT clear connection loss yet.
                            _isConnected = False
                            ' This leaves _lastSuccessfulResponse and _consecutiveTimeouts
                            ' unchanged, so downtime keeps counting from the last good
                            ' response.
                            Return  ' Connection loss stays active
                        End If

                        ' Probe confirmed — handle connection restoration inline
                        Dim downtime As TimeSpan = DateTime.UtcNow - _lastSuccessfulResponse
                        RaiseEvent ConnectionRestored(downtime)
                        RaiseEvent Info($"Connection restored after {downtime.TotalSeconds:F1} seconds downtime (source: {source})")
                        _connectionLossDetected = False
                        _reconnectionAttempts = 0  ' Reset for next time
                        ' StopReconnectionTimer takes _lockObject again. SyncLock is reentrant
                        ' on the same thread, so the nested acquisition does not deadlock.
                        StopReconnectionTimer()
                    End If
                    _lastSuccessfulResponse = DateTime.UtcNow
                    _consecutiveTimeouts = 0
                    _isConnected = True
                Else
                    ' Any healthy report resets this counter to zero, so only failures with no
                    ' success in between count toward the threshold.
                    _consecutiveTimeouts += 1
                    ' ConnectionLost is raised once per outage. With the threshold at 3, the
                    ' third consecutive failure raises it, and the fourth and later do nothing
                    ' until a healthy report clears the flag.
                    If _consecutiveTimeouts >= _connectionLossThreshold AndAlso Not _connectionLossDetected Then
                        Dim timeSinceResponse As TimeSpan = DateTime.UtcNow - _lastSuccessfulResponse
                        _connectionLossDetected = True
                        _isConnected = False
                        ' Handlers for these events run on the reporting thread while
                        ' _lockObject is held. A handler that calls back into this channel
                        ' from another thread waits for the lock.
                        RaiseEvent ConnectionLost($"No responses for {_consecutiveTimeouts} consecutive requests from {source}", timeSinceResponse)
                        RaiseEvent Warning($"Connection lost - starting automatic reconnection every {_config.ReconnectTime}ms")
                        NotifyPollingGroupsOfConnectionLoss()
                        ' Start automatic reconnection
                        StartReconnectionTimer()
                    End If
                End If
            End SyncLock
        Catch ex As Exception
            ' Exceptions from the probe path or from event handlers are reported here instead
            ' of reaching the polling group that reported.
            RaiseEvent [Error]($"Error in connection health reporting: {ex.Message}", ex)
        End Try
    End Sub

    Private Sub NotifyPollingGroupsOfConnectionLoss()
        Try
            For Each group In _pollingGroups.Values
                Try
                    ' Polling groups handle their own recovery
                    If TypeOf group Is PollingGroup Then
                        Dim pollingGroup = CType(group, PollingGroup)
                    End If
                Catch ex As Exception
                    RaiseEvent Warning($"Error notifying polling group of connection loss: {ex.Message}")
                End Try
            Next
        Catch ex As Exception
            RaiseEvent [Error]($"Error notifying polling groups: {ex.Message}", ex)
        End Try
    End Sub

    Private Sub StartReconnectionTimer()
        Try
            SyncLock _lockObject
                If Not _isReconnecting Then
                    _isReconnecting = True
                    ' The due time and the period are both ReconnectTime, so the first attempt
                    ' comes one interval after the loss and then repeats. The _isReconnecting
                    ' guard keeps a second call from re-arming and delaying the schedule.
                    _reconnectionTimer.Change(_config.ReconnectTime, _config.ReconnectTime)
                    RaiseEvent Info($"Automatic reconnection started - will attempt every {_config.ReconnectTime}ms")
                End If
            End SyncLock
        Catch ex As Exception
            RaiseEvent [Error]($"Error starting reconnection timer: {ex.Message}", ex)
        End Try
    End Sub

    Private Sub StopReconnectionTimer()
        Try
            SyncLock _lockObject
                If _isReconnecting Then
                    _isReconnecting = False
                    _reconnectionTimer.Change(Timeout.Infinite, Timeout.Infinite)
                    RaiseEvent Info("Automatic reconnection stopped - connection restored")
                End If
            End SyncLock
        Catch ex As Exception
            RaiseEvent [Error]($"Error stopping reconnection timer: {ex.Message}", ex)
        End Try
    End Sub

    Private Sub NotifyPollingGroupsOfConnectionRestoration()
        Try
            For Each group In _pollingGroups.Values
                Try
                    ' Polling groups resume on their own when they see successful responses
                    RaiseEvent Info("Notified polling groups of connection restoration")
                Catch ex As Exception
                    RaiseEvent Warning($"Error notifying polling group of connection restoration: {ex.Message}")
                End Try
            Next
        Catch ex As Exception
            RaiseEvent [Error]($"Error notifying polling groups of restoration: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies BulkSizeLimits to all polling groups and recreates the concurrency
    ''' semaphore if the capacity has changed.
    ''' </summary>
    Private Sub ApplyLimitsToAllGroups(limits As BulkSizeLimits)
        Dim cap As Integer = limits.MaxConcurrency
        ' When the capacity is unchanged, the current instance and its held permits are kept.
        If cap <> _pollSemaphoreCap Then
            ' Each group keeps the semaphore it was handed, so every existing group must
            ' receive the new instance below. Groups created later pick up _pollSemaphore in
            ' AddTag.
            _pollSemaphore = New SemaphoreSlim(cap, cap)
            _pollSemaphoreCap = cap
        End If
        For Each group In _pollingGroups.Values
            ' Only concrete PollingGroup instances receive limits and the semaphore. Other
            ' IPollingGroup implementations are skipped.
            Dim pg = TryCast(group, PollingGroup)
            If pg IsNot Nothing Then
                pg.BulkReadEngine.ApplyDetectedLimits(limits)
                pg.SetPollSemaphore(_pollSemaphore)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Immediately marks the channel as offline, raises ConnectionLost and starts
    ''' automatic reconnection, without making any TCP/UDP calls and without waiting
    ''' for the consecutive-timeout threshold.
    ''' No-op if the channel is already in connection-lost state.
    ''' </summary>
    Friend Sub ForceConnectionLost(reason As String, source As String)
        Try
            SyncLock _lockObject
                ' Exit Sub inside SyncLock still releases the lock.
                If _connectionLossDetected Then Exit Sub   ' Already offline — nothing to do
                Dim timeSinceResponse As TimeSpan = DateTime.UtcNow - _lastSuccessfulResponse
                _connectionLossDetected = True
                _isConnected = False
                ' This is the same counter value the threshold path in ReportConnectionHealth
                ' reaches, so a later healthy report resets it the same way.
                _consecutiveTimeouts = _connectionLossThreshold ' Keep health counter consistent
                RaiseEvent ConnectionLost($"{reason} (source: {source})", timeSinceResponse)
                RaiseEvent Warning($"Connection lost - starting automatic reconnection every {_config.ReconnectTime}ms (forced)")
                NotifyPollingGroupsOfConnectionLoss()
                StartReconnectionTimer()
            End SyncLock
        Catch ex As Exception
            RaiseEvent [Error]($"Error forcing connection lost: {ex.Message}", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Logs the conservative startup limits used before protocol detection completes.
    ''' </summary>
    Private Sub ApplyConfigurationBasedOptimization()
        ' This only logs the limits. The semaphore keeps its initial capacity of 8 until
        ' ApplyLimitsToAllGroups sees a different MaxConcurrency.
        Dim initialLimits As BulkSizeLimits = BulkSizeLimits.GetOptimizedLimits(ControlLogixFamily.Unknown)
        RaiseEvent Info($"Startup limits (pre-detection): {initialLimits}")
    End Sub

    ' Public properties
    Public Property ConnectionConfig As PlcConnectionConfig Implements IPlcChannel.ConnectionConfig
        Get
            Return _config
        End Get
        Set(value As PlcConnectionConfig)
            _config = value

            ' Stop all polling groups and clear them
            For Each group In _pollingGroups.Values
                ' The setter blocks until each group has stopped. All groups, and with them
                ' all tags, are discarded, so tags must be added again after a config change.
                group.StopPolling().Wait()
            Next
            _pollingGroups.Clear()
        End Set
    End Property

    Public ReadOnly Property IsConnected As Boolean Implements IPlcChannel.IsConnected
        Get
            ' Both flags are needed because _isConnected can be set True by TestConnection
            ' while a loss is still flagged.
            Return _isConnected AndAlso Not _connectionLossDetected
        End Get
    End Property

    ''' <summary>
    ''' Tag-level errors such as NOT_FOUND, BAD_DATA and BAD_PARAM still count as a response.
    ''' Transport errors and any unlisted code count as no response.
    ''' </summary>
    Private Function IsValidConnectionResponse(status As Integer) As Boolean
        Select Case status
            Case LibPlcTagStatus.PLCTAG_STATUS_OK
                Return True
            Case LibPlcTagStatus.PLCTAG_STATUS_PENDING
                Return True
            Case LibPlcTagStatus.PLCTAG_ERR_NOT_FOUND
                Return True
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_DATA
                Return True
            Case LibPlcTagStatus.PLCTAG_ERR_BAD_PARAM
                Return True
            Case LibPlcTagStatus.PLCTAG_ERR_TIMEOUT, LibPlcTagStatus.PLCTAG_ERR_BAD_GATEWAY,
                 LibPlcTagStatus.PLCTAG_ERR_BAD_CONNECTION, LibPlcTagStatus.PLCTAG_ERR_WINSOCK
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Wires polling group events to channel-level events.
    ''' </summary>
    Private Sub WirePollingGroupEvents(rate As Integer, group As IPollingGroup)
        ' The lambda captures the rate, so channel-level batch events carry the group's
        ' polling rate. TagQualityChanged passes no rate.
        AddHandler group.TagValuesBatchUpdated, Sub(batch) RaiseEvent TagValuesBatchUpdated(rate, batch)
        AddHandler group.TagQualityChanged, Sub(tagName, quality) RaiseEvent TagQualityChanged(tagName, quality)
        AddHandler group.BatchQualitySummary, Sub(summary) RaiseEvent BatchQualitySummary(rate, summary)
    End Sub

    ''' <summary>
    ''' Gets the total tags read per second across all polling groups.
    ''' Sum of all polling groups' TagsPerSecond.
    ''' </summary>
    Public ReadOnly Property TotalTagsPerSecond As Double Implements IPlcChannel.TotalTagsPerSecond
        Get
            ' Use lock-free iteration of ConcurrentDictionary.Values
            Return _pollingGroups.Values.Sum(Function(pg) pg.TagsPerSecond)
        End Get
    End Property

    ''' <summary>
    ''' Gets the total bytes currently in-flight across all PollingGroups in this channel.
    ''' Always 0 at channel level.
    ''' </summary>
    Public ReadOnly Property TotalBytesInFlight As Long Implements IPlcChannel.TotalBytesInFlight
        Get
            ' Kept for the interface; bytes are tracked by each PollingGroup
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Gets the polling groups organized by rate.
    ''' Each PollingGroup is exposed through the IPollingGroup interface.
    ''' </summary>
    Public ReadOnly Property PollingGroups As IReadOnlyDictionary(Of Integer, IPollingGroup) Implements IPlcChannel.PollingGroups
        Get
            ' This is the live dictionary, so callers see later additions and removals.
            Return _pollingGroups
        End Get
    End Property

    ''' <summary>
    ''' Gets the total count of good quality tags across all polling groups.
    ''' </summary>
    Public ReadOnly Property TotalGoodTagCount As Integer Implements IPlcChannel.TotalGoodTagCount
        Get
            ' Use lock-free iteration of ConcurrentDictionary.Values
            Return _pollingGroups.Values.Sum(Function(pg) pg.GoodTagCount)
        End Get
    End Property

    ''' <summary>
    ''' Gets the total count of quarantined tags across all polling groups.
    ''' </summary>
    Public ReadOnly Property TotalQuarantinedTagCount As Integer Implements IPlcChannel.TotalQuarantinedTagCount
        Get
            ' Use lock-free iteration of ConcurrentDictionary.Values
            Return _pollingGroups.Values.Sum(Function(pg) pg.QuarantinedTagCount)
        End Get
    End Property

    ''' <summary>
    ''' Gets the overall quality success rate across all tags in this channel.
    ''' Percentage of tags with good quality.
    ''' </summary>
    Public ReadOnly Property OverallQualitySuccessRate As Double Implements IPlcChannel.OverallQualitySuccessRate
        Get
            ' Use lock-free iteration
            Dim totalTags As Integer = _pollingGroups.Values.Sum(Function(pg) pg.TagCount)
            Dim goodTags As Integer = TotalGoodTagCount

            ' An empty channel reports 0, not 100, and never divides by zero.
            If totalTags = 0 Then Return 0.0

            ' Integer / Integer yields a Double in VB, so there is no truncation. For example,
            ' 45 good of 60 tags gives 75.0.
            Return (goodTags / totalTags) * 100.0
        End Get
    End Property

    ''' <summary>
    ''' Gets comprehensive quality statistics for the entire channel.
    ''' Aggregates all polling group statistics.
    ''' </summary>
    Public Function GetOverallQualityStatistics() As QualityStatistics Implements IPlcChannel.GetOverallQualityStatistics
        Dim overallStats = New QualityStatistics()

        ' Lock-free iteration - no global lock
        For Each group In _pollingGroups.Values
            Dim groupStats = group.GetQualityStatistics()
            overallStats.TotalTags += groupStats.TotalTags
            overallStats.GoodQualityTags += groupStats.GoodQualityTags
            overallStats.BadQualityTags += groupStats.BadQualityTags
            overallStats.UncertainQualityTags += groupStats.UncertainQualityTags
            overallStats.QuarantinedTags += groupStats.QuarantinedTags
        Next

        ' The timestamp marks when this aggregation ran, in UTC, not when the groups last
        ' polled.
        overallStats.Timestamp = DateTime.UtcNow
        Return overallStats
    End Function

    ''' <summary>
    ''' Gets all tags across all polling groups filtered by quality level.
    ''' </summary>
    Public Function GetAllTagsByQuality(quality As TagQuality) As List(Of String) Implements IPlcChannel.GetAllTagsByQuality
        Dim allTags As New List(Of String)

        ' Lock-free iteration
        For Each group In _pollingGroups.Values
            ' A tag held by several groups is listed once per group. There is no
            ' de-duplication.
            allTags.AddRange(group.GetTagsByQuality(quality))
        Next

        Return allTags
    End Function
    ''' <summary>
    ''' Stops all polling groups and disposes the reconnection timer.
    ''' </summary>
    Public Sub Dispose()
        Try
            ' Stop reconnection timer
            StopReconnectionTimer()
            ' The timer is stopped before disposal so no further callbacks are scheduled.
            _reconnectionTimer?.Dispose()

            ' Stop all polling groups
            For Each group In _pollingGroups.Values
                Try
                    ' Wait(3000) returns False on timeout without throwing, so a slow group
                    ' delays disposal by at most about 3 seconds before the next one is
                    ' stopped.
                    group.StopPolling().Wait(3000) ' 3 second timeout
                Catch
                    ' Ignore disposal errors
                End Try
            Next

            _pollingGroups.Clear()
            RaiseEvent Info("PlcChannel disposed")
        Catch ex As Exception
            RaiseEvent [Error]($"Error disposing PlcChannel: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Tests basic PLC connectivity with a fast UDP probe and applies the optimized
    ''' limits when the detected controller family is new or changed.
    ''' </summary>
    Public Async Function TestConnection() As Task(Of Boolean) Implements IPlcChannel.TestConnection
        Dim startTime As DateTime = DateTime.UtcNow

        Try
            ' After this await, the rest of the method and the events it raises may run on a
            ' thread-pool thread.
            Dim probe = Await PlcConnectionProbe.ProbeAsync(_config.IpAddress, 3000).ConfigureAwait(False)
            Dim elapsedMs As Double = (DateTime.UtcNow - startTime).TotalMilliseconds

            If probe.IsAlive Then
                ' Any known family that differs from the stored one triggers new limits. A
                ' probe reporting Unknown never overwrites a detected family.
                Dim familyUpgraded As Boolean = (probe.Family <> ControlLogixFamily.Unknown AndAlso
                                                 probe.Family <> _config.DetectedFamily)
                ' Unknown to known already satisfies familyUpgraded, so this adds no extra
                ' case.
                Dim familyConfirmed As Boolean = (_config.DetectedFamily = ControlLogixFamily.Unknown AndAlso
                                                  probe.Family <> ControlLogixFamily.Unknown)
                If familyUpgraded OrElse familyConfirmed Then
                    _config.DetectedFamily = probe.Family
                    Dim families = BulkSizeLimits.GetOptimizedLimits(probe.Family)
                    ApplyLimitsToAllGroups(families)
                    RaiseEvent Info($"UDP probe OK in {elapsedMs:F0}ms — {probe} — applying {families}")
                Else
                    RaiseEvent Info($"UDP probe OK in {elapsedMs:F0}ms — {probe}")
                End If

                ' If a loss is flagged, this call probes the device a second time before
                ' clearing it.
                ReportConnectionHealth(True, "TestConnection")
                ' This is set outside the lock and regardless of the second probe's outcome.
                ' IsConnected still reports False while _connectionLossDetected remains set.
                _isConnected = True
                Return True
            End If

            ' No response from the probe — report as a failed connection test.
            RaiseEvent Info($"UDP probe: no response from {_config.IpAddress} after {elapsedMs:F0}ms")
            ' One failed test counts as one timeout toward the loss threshold.
            ReportConnectionHealth(False, "TestConnection-NoResponse")
            _isConnected = False
            Return False

        Catch ex As Exception
            Dim elapsedMs2 As Double = (DateTime.UtcNow - startTime).TotalMilliseconds
            RaiseEvent [Error]($"Connection test EXCEPTION after {elapsedMs2:F0}ms: {ex.Message}", ex)
            ReportConnectionHealth(False, "TestConnection-Exception")
            _isConnected = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attempts to reconnect by updating configuration and testing.
    ''' </summary>
    Public Async Function UpdateConnection(config As PlcConnectionConfig) As Task(Of Boolean) Implements IPlcChannel.UpdateConnection
        ConnectionConfig = config
        ' At this point the groups have already been cleared by the setter, so a successful
        ' test applies limits to no groups.
        Return Await TestConnection()
    End Function

    ''' <summary>
    ''' Automatic reconnection timer callback.
    ''' Attempts to restore connection when in connection-lost state.
    ''' </summary>
    Private Async Sub OnReconnectionTimer(state As Object)
        If Interlocked.Exchange(_reconnectionInProgress, 1) = 1 Then Exit Sub
        Try
            ' Only attempt reconnection if we're in connection-lost state
            If _isReconnecting AndAlso Not _isConnected Then
                _reconnectionAttempts += 1
                RaiseEvent ReconnectionAttempt(_reconnectionAttempts)
                RaiseEvent Info($"Automatic reconnection attempt #{_reconnectionAttempts}")
                Dim attempt As Integer = _reconnectionAttempts

                ' Try to establish connection
                Dim connectionRestored As Boolean = Await TestConnection()

                ' TestConnection has already passed through ReportConnectionHealth(True). When
                ' the loss flag was set and its own probe answered, that call has already
                ' raised ConnectionRestored, reset _reconnectionAttempts and stopped this
                ' timer.
                If connectionRestored AndAlso Not _connectionLossDetected Then
                    RaiseEvent Info($"Automatic reconnection successful on attempt #{attempt}")

                    ' Reset connection state
                    SyncLock _lockObject
                        _connectionLossDetected = False
                        _isConnected = True
                        _consecutiveTimeouts = 0
                        _reconnectionAttempts = 0
                    End SyncLock

                    ' Notify polling groups that connection is restored
                    NotifyPollingGroupsOfConnectionRestoration()

                    ' Stop reconnection timer since we're connected
                    StopReconnectionTimer()
                Else
                    RaiseEvent Warning($"Automatic reconnection attempt #{_reconnectionAttempts} failed - will retry in {_config.ReconnectTime}ms")
                End If
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Error during automatic reconnection attempt: {ex.Message}", ex)
        Finally
            Interlocked.Exchange(_reconnectionInProgress, 0)
        End Try
    End Sub

    ''' <summary>
    ''' Adds a tag to the polling group for its rate, creating and starting the group if needed.
    ''' </summary>
    Public Async Function AddTag(tagName As String, dataType As PlcDataType, pollingRate As Integer) As Task(Of Boolean) Implements IPlcChannel.AddTag
        ' Add the tag to the polling group and return the result
        Dim created As PollingGroup = Nothing
        Dim group = _pollingGroups.GetOrAdd(pollingRate, Function(rate)
                                                              ' ConcurrentDictionary may run this factory more
                                                              ' than once for the same rate when calls race. Only
                                                              ' one returned group is stored and receives the tag.
                                                              Dim newGroup = New PollingGroup(rate, Me)
                                                              created = newGroup

                                                              ' Wire events from the polling group to the channel
                                                              WirePollingGroupEvents(rate, newGroup)

                                                              ' Apply the limits for the detected family to the new polling group
                                                              Dim initialLimits As BulkSizeLimits = BulkSizeLimits.GetOptimizedLimits(_config.DetectedFamily)
                                                              newGroup.BulkReadEngine.ApplyDetectedLimits(initialLimits)

                                                              ' Inject shared channel-wide semaphore
                                                              newGroup.SetPollSemaphore(_pollSemaphore)

                                                              ' This blocks inside the factory until polling has
                                                              ' started, before AddTag is called on the group.
                                                              newGroup.StartPolling().Wait() ' Start the new polling group immediately
                                                              Return newGroup
                                                          End Function)
        If created IsNot Nothing AndAlso Not ReferenceEquals(created, group) Then
            Await created.StopPolling()
        End If
        Return Await group.AddTag(New TagRequest(tagName, dataType, pollingRate))
    End Function

    ''' <summary>
    ''' Removes a tag from all polling groups in the channel.
    ''' </summary>
    Public Async Function RemoveTag(tagName As String) As Task(Of Boolean) Implements IPlcChannel.RemoveTag
        Dim success As Boolean = False

        For Each group In _pollingGroups.Values
            ' Or, not OrElse, is used so every group's RemoveTag is awaited even after one
            ' succeeds. The result is True if any group removed the tag, and False when there
            ' are no groups.
            success = success Or Await group.RemoveTag(tagName)
        Next

        Return success
    End Function
End Class
