Imports System.Collections.Concurrent
Imports System.Text.RegularExpressions
Imports System.Threading

Public Class BadTagManager
    Implements IDisposable

    ' Events for notifying the main driver
    Public Event Info(message As String)
    Public Event Debug(message As String)
    Public Event [Error](message As String, ex As Exception)
    Public Event TagRecovered(tagName As String)
    Public Event TagFailedRecovery(tagName As String, attemptCount As Integer)
    Public Event RecoveryStatistics(stats As RecoveryStatistics)
    Public Event RecoverySuspended(reason As String)
    Public Event BadTagsDetected(tags As Dictionary(Of String, String))

    ' Configurable circuit breaker limit for bad tags
    Public Property BadTagCircuitBreakerLimit As Integer = 100

    ' Configurable event enabling (for performance optimization)
    Public Property InfoEventsEnabled As Boolean
        Get
            Return _infoEventsEnabled
        End Get
        Set(value As Boolean)
            _infoEventsEnabled = value
            If value Then
                ' The flag is set before raising, so enabling always logs this confirmation.
                RaiseInfoEvent("Info events enabled for BadTagManager")
            End If
        End Set
    End Property

    Public ReadOnly Property IsRecoveryPaused As Boolean
        Get
            Return _recoveryPaused
        End Get
    End Property

    Public ReadOnly Property IsRecoverySuspended As Boolean
        Get
            Return _isRecoverySuspended
        End Get
    End Property


    ' Configuration
    Private ReadOnly _connectionConfig As PlcConnectionConfig

    ' Bad tag quarantine storage
    Private ReadOnly _badTags As ConcurrentDictionary(Of String, BadTagInfo)

    ' Recovery polling
    Private ReadOnly _recoveryTimer As Threading.Timer
    Private ReadOnly _recoveryInterval As Integer = 30000 ' 30 seconds
    Private _isRecoveryRunning As Boolean = False

    ' Statistics tracking
    Private _disposed As Boolean = False
    Private _totalTagsRecovered As Integer = 0
    Private _totalRecoveryFailures As Integer = 0
    Private _sessionStartTime As DateTime = DateTime.UtcNow
    Private _infoEventsEnabled As Boolean = False

    ' Recovery pause management (for connection health optimization)
    Private _recoveryPaused As Boolean = False
    Private _pauseReason As String = ""
    Private _isRecoverySuspended As Boolean = False

    ' Recovery activity heartbeat (for LB quarantine release logic)
    Private _lastRecoveryActivity As DateTime = DateTime.UtcNow
    Private _lastStatsEmit As DateTime = DateTime.MinValue
    Private _lastPauseTime As DateTime = DateTime.MinValue

    ' Heartbeat sampling config
    Private ReadOnly _heartbeatSampleSize As Integer = 8 ' number of tags to test during heartbeat
    ''' <summary>
    ''' Kept below the 30 s interval so a pause skips at most one recovery tick.
    ''' </summary>
    Private ReadOnly _pauseGraceSeconds As Integer = 25 ' staggered heartbeat window before falling back to idle stats


    ''' <summary>
    ''' Initializes a new instance of the BadTagManager
    ''' </summary>
    ''' <param name="connectionConfig">PLC connection configuration for recovery testing</param>
    Public Sub New(connectionConfig As PlcConnectionConfig)
        _connectionConfig = connectionConfig
        _badTags = New ConcurrentDictionary(Of String, BadTagInfo)()

        ' Setup recovery polling timer (but don't start it yet)
        _recoveryTimer = New Threading.Timer(AddressOf OnRecoveryTimer, Nothing, Timeout.Infinite, Timeout.Infinite)

        _sessionStartTime = DateTime.UtcNow
        RaiseInfoEvent($"Created BadTagManager with {_recoveryInterval}ms recovery interval")
    End Sub

    ''' <summary>
    ''' Raises an Info event if info events are enabled (performance optimization)
    ''' </summary>
    ''' <param name="message">Info message text</param>
    Private Sub RaiseInfoEvent(message As String)
        If _infoEventsEnabled Then
            RaiseEvent Info(message)
        End If
    End Sub

    ''' <summary>
    ''' Adds a tag to the bad tag quarantine
    ''' </summary>
    ''' <param name="tagName">Name of the tag that failed</param>
    ''' <param name="errorMessage">Error message from the failure</param>
    Public Sub AddBadTag(tagName As String, errorMessage As String)
        ' Routed through the bulk path so single adds also hit the circuit breaker and raise
        ' BadTagsDetected.
        AddBadTags(New Dictionary(Of String, String) From {{tagName, errorMessage}})
    End Sub

    ''' <summary>
    ''' Adds multiple tags to the bad tag quarantine efficiently
    ''' </summary>
    ''' <param name="tagsToAdd">Dictionary of tag names and their error messages</param>
    Public Sub AddBadTags(tagsToAdd As Dictionary(Of String, String))
        ' Nothing or an empty batch returns without raising any event.
        If tagsToAdd Is Nothing OrElse tagsToAdd.Count = 0 Then Return

        Try
            Dim newlyAddedTags = New Dictionary(Of String, String)

            ' Tags that arrive while recovery is suspended are dropped, not queued, so they never
            ' reach quarantine or BadTagsDetected.
            For Each kvp In tagsToAdd
                ' Check circuit breaker inside AddBadTag as well
                If _isRecoverySuspended Then Continue For

                Dim tagName = kvp.Key
                Dim errorMessage = kvp.Value

                ' A tag already in quarantine keeps its original BadTagInfo and first error
                ' message. TryAdd guards against a concurrent add of the same name, and only tags
                ' this call actually inserted are reported.
                If Not _badTags.ContainsKey(tagName) Then
                    Dim badTagInfo As New BadTagInfo(tagName, errorMessage)
                    If _badTags.TryAdd(tagName, badTagInfo) Then
                        newlyAddedTags.Add(tagName, errorMessage)
                    End If

                    ' Check circuit breaker
                    If Not _isRecoverySuspended AndAlso _badTags.Count > Me.BadTagCircuitBreakerLimit Then
                        _isRecoverySuspended = True
                        ' _isRecoveryRunning stays True, so ResumeRecovery can restart the timer
                        ' without another StartRecoveryPolling.
                        _recoveryTimer.Change(Timeout.Infinite, Timeout.Infinite)
                        RaiseEvent RecoverySuspended($"Limit of {Me.BadTagCircuitBreakerLimit} bad tags exceeded. Recovery is suspended.")
                        RaiseInfoEvent("Circuit breaker tripped. Discarding remaining tags in this batch.")
                        Exit For
                    End If
                End If
            Next

            ' Trigger the detection event once with all new tags for efficient handling by the driver
            If newlyAddedTags.Count > 0 Then
                RaiseInfoEvent($"Quarantined {newlyAddedTags.Count} new bad tags.")
                ' Raised once per batch after the loop, even when the breaker stopped it early, so
                ' the driver sees every tag that did enter quarantine.
                RaiseEvent BadTagsDetected(newlyAddedTags)
            End If

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in bulk AddBadTags: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a tag from bad tag quarantine
    ''' </summary>
    ''' <param name="tagName">Name of the tag to remove</param>
    Public Sub RemoveTag(tagName As String)
        Try
            Dim badTagInfo As BadTagInfo = Nothing
            If _badTags.TryRemove(tagName, badTagInfo) Then
                RaiseInfoEvent($"Removed tag {tagName} from bad tag group")
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Exception removing tag {tagName}: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Checks if a tag is currently bad
    ''' </summary>
    ''' <param name="tagName">Name of the tag to check</param>
    ''' <returns>True if tag is bad, False otherwise</returns>
    Public Function IsTagBad(tagName As String) As Boolean
        Return _badTags.ContainsKey(tagName)
    End Function

    ''' <summary>
    ''' Gets count of currently bad tags
    ''' </summary>
    Public ReadOnly Property BadTagCount As Integer
        Get
            Return _badTags.Count
        End Get
    End Property

    ''' <summary>
    ''' Gets list of all currently bad tags with their info
    ''' </summary>
    ''' <returns>List of bad tag information</returns>
    Public Function GetBadTags() As List(Of BadTagInfo)
        Return _badTags.Values.ToList()
    End Function

    ''' <summary>
    ''' Temporarily disables bad tag recovery during connection health issues
    ''' Recovery remains paused until the connection is confirmed healthy again
    ''' </summary>
    Public Sub PauseRecovery()
        Try
            ' Only the first pause records a time; repeated calls do not extend the grace window.
            If Not _recoveryPaused Then
                _recoveryPaused = True
                _pauseReason = "Connection health issues detected"
                _lastPauseTime = DateTime.UtcNow
                RaiseInfoEvent($"Bad tag recovery PAUSED - {_pauseReason}")
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Error pausing recovery: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Re-enables bad tag recovery when connection is healthy
    ''' </summary>
    Public Sub ResumeRecovery()
        Try
            ' Resume also clears the circuit breaker and restarts the timer with due time 0, so a
            ' cycle runs at once. The callback still returns early unless polling was started.
            If _isRecoverySuspended Then
                _isRecoverySuspended = False
                RaiseInfoEvent("Circuit breaker reset by manual resume.")
                ' Restart the timer
                _recoveryTimer.Change(0, _recoveryInterval)
            End If

            If _recoveryPaused Then
                _recoveryPaused = False
                _pauseReason = ""
                RaiseInfoEvent("Bad tag recovery RESUMED - connection restored")
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Error resuming recovery: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Exposes last recovery activity timestamp (UTC)
    ''' </summary>
    Public ReadOnly Property LastRecoveryActivityUtc As DateTime
        Get
            Return _lastRecoveryActivity
        End Get
    End Property

    ''' <summary>
    ''' Forces a recovery cycle (used for legacy staggered heartbeat - now mostly handled by main recovery timer)
    ''' </summary>
    ''' <param name="includeFull">If true, tests more tags than the heartbeat sample.</param>
    Public Sub ForceRecoveryCycle(Optional includeFull As Boolean = False)
        Try
            ' An empty quarantine leaves _lastRecoveryActivity unchanged.
            If _badTags.IsEmpty Then Return
            Dim tagsSnapshot As List(Of BadTagInfo) = _badTags.Values.ToList()

            If Not includeFull Then
                ' This path never updates test counts or removes tags, so the same least-tested
                ' tags are chosen each call. Its only state change is _lastRecoveryActivity.
                tagsSnapshot = tagsSnapshot.OrderBy(Function(t) t.RecoveryTestCount).Take(_heartbeatSampleSize).ToList()
            End If

            For Each tag In tagsSnapshot
                Dim tagHandle As Integer = LibPlcTagMethods.plc_tag_create(Me.BuildRecoveryProbeTagString(tag.TagName, 50), 50)
                If tagHandle >= 0 Then
                    LibPlcTagMethods.plc_tag_destroy(tagHandle)
                End If
            Next

            _lastRecoveryActivity = DateTime.UtcNow
            RaiseInfoEvent($"ForceRecoveryCycle executed ({tagsSnapshot.Count} tags, full={includeFull})")
        Catch ex As Exception
            RaiseEvent [Error]($"ForceRecoveryCycle error: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Starts periodic recovery polling for bad tags
    ''' </summary>
    Public Sub StartRecoveryPolling()
        Try
            If Not _isRecoveryRunning AndAlso Not _disposed Then
                _isRecoveryRunning = True
                ' Due time 0 runs the first cycle immediately, then every _recoveryInterval.
                _recoveryTimer.Change(0, _recoveryInterval) ' Start immediately, then every interval
                RaiseInfoEvent($"Started bad tag recovery polling every {_recoveryInterval}ms")
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Exception starting recovery polling: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stops periodic recovery polling for bad tags
    ''' </summary>
    Public Sub StopRecoveryPolling()
        Try
            If _isRecoveryRunning Then
                _isRecoveryRunning = False
                _recoveryTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                RaiseInfoEvent("Stopped bad tag recovery polling")
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Exception stopping recovery polling: {ex.Message}", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only the tested count and duration come from the caller; the recovered and failed figures
    ''' are session totals.
    ''' </summary>
    Private Sub EmitIdleStats(tested As Integer, recovered As Integer, durationMs As Double)
        _lastStatsEmit = DateTime.UtcNow
        Dim stats As New RecoveryStatistics With {
            .Timestamp = DateTime.UtcNow,
            .TotalBadTags = _badTags.Count,
            .TagsTested = tested,
            .TagsRecovered = _totalTagsRecovered,
            .TagsFailedRecovery = _totalRecoveryFailures,
            .TestDurationMs = durationMs
        }
        RaiseEvent RecoveryStatistics(stats)
    End Sub

    ''' <summary>
    ''' Processes a single tag that has recovered successfully
    ''' </summary>
    Private Sub ProcessRecoveredTag(tagName As String)
        Try
            Dim badTagInfo As BadTagInfo = Nothing
            If _badTags.TryRemove(tagName, badTagInfo) Then
                RaiseInfoEvent($"Tag {tagName} RECOVERED after {badTagInfo.RecoveryTestCount} tests, {(DateTime.UtcNow - badTagInfo.FirstFailureTime).TotalDays:F1} days in quarantine")
                RaiseEvent TagRecovered(tagName)
            End If
        Catch ex As Exception
            RaiseEvent [Error]($"Exception processing recovered tag {tagName}: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gets current recovery statistics
    ''' </summary>
    Public Function GetRecoveryStatistics() As RecoveryStatistics
        Try
            Dim stats As New RecoveryStatistics With {
                .Timestamp = DateTime.UtcNow,
                .TotalBadTags = _badTags.Count,
                .TagsTested = 0, ' Will be updated during recovery cycles
                .TagsRecovered = _totalTagsRecovered,
                .TagsFailedRecovery = _totalRecoveryFailures,
                .TestDurationMs = 0, ' Will be updated during recovery cycles
                .SessionDurationHours = (DateTime.UtcNow - _sessionStartTime).TotalHours
            }

            ' Calculate additional statistics if we have bad tags
            If _badTags.Count > 0 Then
                ' Guarded by the count check because Average and Max throw on an empty sequence.
                ' The values are hours.
                stats.AverageTimeInQuarantine = _badTags.Values.Average(Function(tag) (DateTime.UtcNow - tag.FirstFailureTime).TotalHours)
                stats.LongestTimeInQuarantine = _badTags.Values.Max(Function(tag) (DateTime.UtcNow - tag.FirstFailureTime).TotalHours)
                stats.TotalRecoveryTests = _badTags.Values.Sum(Function(tag) tag.RecoveryTestCount)
            End If

            Return stats

        Catch ex As Exception
            RaiseEvent [Error]($"Exception getting recovery statistics: {ex.Message}", ex)
            ' On failure the caller gets default statistics rather than an exception.
            Return New RecoveryStatistics()
        End Try
    End Function

    ''' <summary>
    ''' Gets tags that have been quarantined the longest
    ''' </summary>
    ''' <param name="count">Maximum number of tags to return</param>
    ''' <returns>List of oldest quarantined tags</returns>
    Public Function GetLongestQuarantinedTags(count As Integer) As List(Of BadTagInfo)
        Try
            ' A count of zero or less yields an empty list.
            Return _badTags.Values.
                OrderByDescending(Function(tag) DateTime.UtcNow - tag.FirstFailureTime).
                Take(count).
                ToList()
        Catch ex As Exception
            RaiseEvent [Error]($"Exception getting longest quarantined tags: {ex.Message}", ex)
            Return New List(Of BadTagInfo)()
        End Try
    End Function

    ''' <summary>
    ''' Disposes of resources and stops recovery polling
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _disposed Then
            ' _disposed is set first so StartRecoveryPolling refuses to restart, and a callback
            ' already queued exits at its entry check.
            _disposed = True

            StopRecoveryPolling()
            _recoveryTimer?.Dispose()

            RaiseInfoEvent($"Disposed BadTagManager - Session Summary: {_totalTagsRecovered} tags recovered, {_totalRecoveryFailures} failures")
        End If
    End Sub

    ''' <summary>
    ''' The probe string is built from the connection prefix plus the bare name, so a stored full
    ''' tag string cannot duplicate the name.
    ''' </summary>
    Private Function BuildRecoveryProbeTagString(tagName As String, timeoutMs As Integer) As String
        Return $"{_connectionConfig.TagStringPrefix}&name={tagName}&timeout={timeoutMs}"
    End Function

    ''' <summary>
    ''' Timer callback for recovery polling - tests bad tags for recovery
    ''' </summary>
    Private Async Sub OnRecoveryTimer(state As Object)
        Me.RaiseInfoEvent($"Recovery timer: Running={Me._isRecoveryRunning} Paused={Me._recoveryPaused} Suspended={Me._isRecoverySuspended} Bad={Me._badTags.Count}")
        ' These exits emit no statistics. A suspended or empty quarantine goes silent rather than
        ' reporting zeros.
        If Not _isRecoveryRunning OrElse _disposed OrElse _badTags.IsEmpty OrElse _isRecoverySuspended Then Return

        Try
            Dim cycleStart As DateTime = DateTime.UtcNow
            Dim recoveredTagNames As New List(Of String)()
            Dim failedRecoveryTagNames As New List(Of String)()

            Dim runFullSweep As Boolean = True
            ' While paused, probing is skipped for the first _pauseGraceSeconds after the pause.
            ' Past that window only a small sample is probed. With a 30 s tick and a 25 s window,
            ' at most one tick per pause is skipped: a pause at t=10 s skips the tick at 30 s and
            ' samples at 60 s.
            If _recoveryPaused Then
                Dim secondsSincePause As Double = (DateTime.UtcNow - Me._lastPauseTime).TotalSeconds
                If secondsSincePause < _pauseGraceSeconds Then
                    ' _lastStatsEmit starts at MinValue, so the first idle tick always emits, and
                    ' later ones at most every 30 s.
                    If (DateTime.UtcNow - _lastStatsEmit).TotalSeconds >= 30 Then
                        EmitIdleStats(0, 0, 0)
                    End If
                    Return
                End If
                runFullSweep = False
            End If

            ' Snapshot of the pairs; a tag removed during the cycle may still be probed once.
            Dim tagsToTest = _badTags.ToList()
            If Not runFullSweep Then
                ' The sample favours tags tested least, then tags with the fewest consecutive
                ' successes, so a paused cycle spreads probes across the quarantine.
                tagsToTest = tagsToTest.OrderBy(Function(k) k.Value.RecoveryTestCount).ThenBy(Function(k) k.Value.ConsecutiveRecoverySuccesses).Take(_heartbeatSampleSize).ToList()
            End If


            ' Test each bad tag with 50ms timeout
            For Each kvp In tagsToTest
                Dim tagName = kvp.Key
                Dim badTag = kvp.Value

                Try
                    Dim testStartTime As DateTime = DateTime.UtcNow

                    ' IMPORTANT: NativeTag inherits NativeTagManager.plc_tag_create and registers itself with our dispatcher
                    ' The destroy MUST come from the same class that created the tag to avoid NotSupportedException
                    ' Use raw LibPlcTagMethods.plc_tag_create to bypass dupe detection
                    ' Build tag string directly from connection config instead of existing tag string to avoid name duplication
                    Dim probeTagString = Me.BuildRecoveryProbeTagString(tagName, 50)
                    ' The 50 ms timeout goes both in the tag string and in the create call. A
                    ' negative return is a libplctag status code and counts as a failed probe.
                    Dim tagHandle As Integer = LibPlcTagMethods.plc_tag_create(probeTagString, 50)
                    Dim testDurationMs As Double = (DateTime.UtcNow - testStartTime).TotalMilliseconds

                    ' Update badTagInfo properties (thread-safe since these are value types)
                    badTag.LastRecoveryTest = DateTime.UtcNow
                    badTag.RecoveryTestCount += 1
                    badTag.LastRecoveryTestDurationMs = testDurationMs

                    ' Track consecutive success/failure counters
                    Dim wasGood As Boolean = (tagHandle >= 0)
                    If tagHandle >= 0 Then
                        ' The handle is destroyed right away; the probe only checks that the tag
                        ' can be created.
                        LibPlcTagMethods.plc_tag_destroy(tagHandle)
                    End If

                    ' Track consecutive success/failure counters
                    If wasGood Then
                        badTag.ConsecutiveRecoverySuccesses += 1
                        badTag.ConsecutiveRecoveryFailures = 0
                        ' Mark as recovered if 2+ consecutive successful tests (1st pass simple rule)
                        If badTag.ConsecutiveRecoverySuccesses >= 2 Then
                            recoveredTagNames.Add(tagName)
                        End If
                    Else
                        badTag.ConsecutiveRecoveryFailures += 1
                        badTag.ConsecutiveRecoverySuccesses = 0
                        failedRecoveryTagNames.Add(tagName)
                    End If

                Catch ex As Exception
                    badTag.ConsecutiveRecoveryFailures += 1
                    badTag.ConsecutiveRecoverySuccesses = 0
                    failedRecoveryTagNames.Add(tagName)
                End Try
            Next

            ' Phase 2: Update state and raise events (after testing all tags)
            ' Process recovered tags
            For Each tagName As String In recoveredTagNames
                ' Removal happens after all probes so the snapshot being iterated is not changed
                ' mid-cycle.
                ProcessRecoveredTag(tagName)
                Interlocked.Increment(_totalTagsRecovered)
            Next

            ' Raise failed recovery events (status update, not new detection)
            For Each tagName In failedRecoveryTagNames
                ' A tag removed since its probe, for example by RemoveTag, raises no event and is
                ' not counted. _totalRecoveryFailures counts failed probes, not tags, so one tag
                ' failing ten cycles adds ten.
                Dim badTag = _badTags.GetValueOrDefault(tagName)
                If badTag IsNot Nothing Then
                    RaiseEvent TagFailedRecovery(tagName, badTag.RecoveryTestCount)
                    Interlocked.Increment(_totalRecoveryFailures)
                End If
            Next

            ' Update last activity timestamp and emit periodic only
            _lastRecoveryActivity = DateTime.UtcNow
            Dim cycleDuration As Double = (DateTime.UtcNow - cycleStart).TotalMilliseconds
            ' TagsRecovered and TagsFailedRecovery carry session totals, not this cycle's counts.
            Dim stats As New RecoveryStatistics With {
                .Timestamp = DateTime.UtcNow,
                .TotalBadTags = _badTags.Count,
                .TagsTested = tagsToTest.Count,
                .TagsRecovered = _totalTagsRecovered,
                .TagsFailedRecovery = _totalRecoveryFailures,
                .TestDurationMs = cycleDuration
            }
            RaiseEvent RecoveryStatistics(stats)
            _lastStatsEmit = DateTime.UtcNow

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in recovery polling: {ex.Message}", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Attempts to recover a single bad tag by creating/reading/destroying it
    ''' </summary>
    Private Async Function TestTagRecovery(tagName As String, badTag As BadTagInfo) As Task(Of Boolean)
        Try
            ' Don't test if recovery is paused
            If _recoveryPaused OrElse _isRecoverySuspended Then
                RaiseEvent Debug($"Recovery paused or suspended - skipping test for {tagName}")
                Return False
            End If

            ' Build tag string using connection configuration (TagStringPrefix + tag-specific parts)
            Dim tagString As String = Me.BuildRecoveryProbeTagString(tagName, 1000)

            ' Create native tag instance for this test
            Dim nativeTag As New NativeTag(tagString, 4)

            Try

                ' Record test time and duration
                Dim testStartTime As DateTime = DateTime.UtcNow
                Dim testSuccess As Boolean = Await nativeTag.ReadAsync(1000)
                Dim testDurationMs As Double = (DateTime.UtcNow - testStartTime).TotalMilliseconds

                ' Update badTagInfo properties (thread-safe since these are value types)
                badTag.LastRecoveryTest = DateTime.UtcNow
                ' The count is updated only when the read completes; a thrown read falls through
                ' to the outer catch uncounted.
                badTag.RecoveryTestCount += 1
                badTag.LastRecoveryTestDurationMs = testDurationMs


                If testSuccess Then
                    RaiseEvent Debug($"Recovery test SUCCESS for {tagName}: {testDurationMs}ms")
                    Return True
                Else
                    RaiseEvent Debug($"Recovery test FAILED for {tagName}: {testDurationMs}ms")
                    Return False
                End If
            Finally
                ' Always destroy test tag
                If nativeTag IsNot Nothing Then nativeTag.Dispose()
            End Try

        Catch ex As Exception
            RaiseEvent [Error]($"Exception in recovery test for {tagName}: {ex.Message}", ex)
            Return False
        End Try
    End Function

End Class
