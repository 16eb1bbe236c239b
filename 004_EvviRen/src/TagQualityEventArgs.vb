Imports System

''' <summary>
''' Event arguments for tag quality change notifications
''' </summary>
Public Class TagQualityChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Name of the tag whose quality changed
    ''' </summary>
    Public Property TagName As String

    ''' <summary>
    ''' Previous quality level
    ''' </summary>
    Public Property OldQuality As TagQuality

    ''' <summary>
    ''' New quality level
    ''' </summary>
    Public Property NewQuality As TagQuality

    ''' <summary>
    ''' Timestamp when the quality changed
    ''' </summary>
    Public Property Timestamp As DateTime

    ''' <summary>
    ''' Reason for the quality change
    ''' </summary>
    Public Property ChangeReason As String

    ''' <summary>
    ''' Creates a new TagQualityChangedEventArgs
    ''' </summary>
    Public Sub New(tagName As String, oldQuality As TagQuality, newQuality As TagQuality, reason As String)
        Me.TagName = tagName
        Me.OldQuality = oldQuality
        Me.NewQuality = newQuality
        ' This time comes from when the arguments are built, in UTC, not from when the driver
        ' saw the change.
        Me.Timestamp = DateTime.UtcNow
        Me.ChangeReason = reason
    End Sub
End Class

''' <summary>
''' Event arguments for batch quality summary events
''' </summary>
Public Class BatchQualitySummaryEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Polling group for this batch
    ''' </summary>
    Public Property PollingGroup As Integer

    ''' <summary>
    ''' Timestamp of the batch
    ''' </summary>
    Public Property Timestamp As DateTime

    ''' <summary>
    ''' Total number of tags in the batch
    ''' </summary>
    Public Property TotalTags As Integer

    ''' <summary>
    ''' Number of GOOD quality tags
    ''' </summary>
    Public Property GoodTags As Integer

    ''' <summary>
    ''' Number of BAD quality tags
    ''' </summary>
    Public Property BadTags As Integer

    ''' <summary>
    ''' Number of UNCERTAIN quality tags
    ''' </summary>
    Public Property UncertainTags As Integer

    ''' <summary>
    ''' Success rate for the batch (GOOD / total)
    ''' </summary>
    Public Property SuccessRate As Double

    ''' <summary>
    ''' List of quality issues detected in this batch
    ''' </summary>
    Public Property QualityIssues As List(Of String)

    ''' <summary>
    ''' Creates a new BatchQualitySummaryEventArgs from a TagValueBatch
    ''' </summary>
    Public Sub New(batch As TagValueBatch)
        ' The counts and rate are copied from the batch as they are, not worked out again, so
        ' Good, Bad and Uncertain need not add up to TotalTags here. A Nothing batch fails on
        ' this line.
        Me.PollingGroup = batch.PollingGroup
        Me.Timestamp = batch.Timestamp
        Me.TotalTags = batch.TotalTagCount
        Me.GoodTags = batch.GoodTagCount
        Me.BadTags = batch.BadTagCount
        Me.UncertainTags = batch.UncertainTagCount
        Me.SuccessRate = batch.SuccessRate
        ' The list is always created, so a batch with no Bad or Uncertain tags gives an empty
        ' list rather than Nothing.
        Me.QualityIssues = New List(Of String)()

        ' Generate quality issues
        If Me.BadTags > 0 Then
            ' Good tags never add an issue; there is at most one entry for Bad and one for
            ' Uncertain.
            Me.QualityIssues.Add($"{Me.BadTags} tags with BAD quality")
        End If

        If Me.UncertainTags > 0 Then
            Me.QualityIssues.Add($"{Me.UncertainTags} tags with UNCERTAIN quality")
        End If
    End Sub
End Class

''' <summary>
''' Quality statistics for monitoring and reporting
''' </summary>
Public Class QualityStatistics

    ''' <summary>
    ''' Timestamp when statistics were collected
    ''' </summary>
    Public Property Timestamp As DateTime

    ''' <summary>
    ''' Total number of tags being monitored
    ''' </summary>
    Public Property TotalTags As Integer

    ''' <summary>
    ''' Number of tags with GOOD quality
    ''' </summary>
    Public Property GoodQualityTags As Integer

    ''' <summary>
    ''' Number of tags with BAD quality
    ''' </summary>
    Public Property BadQualityTags As Integer

    ''' <summary>
    ''' Number of tags with UNCERTAIN quality
    ''' </summary>
    Public Property UncertainQualityTags As Integer

    ''' <summary>
    ''' Number of quarantined tags excluded from polling
    ''' </summary>
    Public Property QuarantinedTags As Integer

    ''' <summary>
    ''' Overall success rate (good quality / total tags)
    ''' </summary>
    Public ReadOnly Property SuccessRate As Double
        Get
            ' With no tags the rate is 0 rather than a division by zero. The result is a
            ' percentage from 0 to 100, so 45 good of 60 tags gives 75.0.
            If Me.TotalTags = 0 Then Return 0.0
            Return (Me.GoodQualityTags / Me.TotalTags) * 100.0
        End Get
    End Property

    ''' <summary>
    ''' Formatted string representation of quality statistics
    ''' </summary>
    Public Overrides Function ToString() As String
        ' The rate is shown to one decimal place, for example "45/60 good (75.0%)".
        Return $"Quality: {Me.GoodQualityTags}/{Me.TotalTags} good ({Me.SuccessRate:F1}%), {Me.QuarantinedTags} quarantined"
    End Function
End Class

''' <summary>
''' Quality decision for a single tag
''' </summary>
Public Class TagQualityDecision
    ''' <summary>
    ''' This type uses TagQualityLevel, not the TagQuality type that TagQualityChangedEventArgs
    ''' carries.
    ''' </summary>
    Public Property TagName As String
    Public Property NewQuality As TagQualityLevel
    Public Property Action As TagQualityAction
End Class

''' <summary>
''' Class for tracking quality state per tag
''' </summary>
Public Class TagQualityState
    Public Property TagName As String
    ''' <summary>
    ''' A new state starts as Good with both counters at zero, so its first failed read moves it
    ''' straight to Uncertain.
    ''' </summary>
    Public Property CurrentQuality As TagQualityLevel = TagQualityLevel.Good
    Public Property ConsecutiveFailures As Integer = 0
    Public Property ConsecutiveSuccesses As Integer = 0
    Public Property LastUpdateTime As DateTime = DateTime.UtcNow

    Public Sub New(tagName As String)
        Me.TagName = tagName
    End Sub

    ''' <summary>
    ''' A read counts as a success only when it has a value and its quality is Good; a missing
    ''' value, or any other quality, counts as a failure and clears the success streak.
    ''' </summary>
    Public Sub UpdateQuality(hasValue As Boolean, quality As TagQualityLevel)
        Me.LastUpdateTime = DateTime.UtcNow

        If hasValue AndAlso quality = TagQualityLevel.Good Then
            Me.ConsecutiveSuccesses += 1
            Me.ConsecutiveFailures = 0
        Else
            Me.ConsecutiveFailures += 1
            Me.ConsecutiveSuccesses = 0
        End If

        ' Determine quality based on consecutive results
        If Me.ConsecutiveFailures >= 3 Then
            Me.CurrentQuality = TagQualityLevel.Bad
        ElseIf Me.ConsecutiveSuccesses >= 2 AndAlso Me.ConsecutiveFailures = 0 Then
            Me.CurrentQuality = TagQualityLevel.Good
        ElseIf Me.ConsecutiveFailures > 0 AndAlso Me.ConsecutiveFailures < 3 Then
            Me.CurrentQuality = TagQualityLevel.Uncertain
        End If
    End Sub
End Class

''' <summary>
''' Information about a quarantined bad tag for recovery monitoring
''' </summary>
Public Class BadTagInfo
    ''' <summary>
    ''' Creates a new BadTagInfo for a tag entering quarantine due to BAD quality
    ''' </summary>
    Public Sub New(tagName As String, errorMessage As String)
        Me.TagName = tagName
        ' This is taken in UTC, like the UtcNow read in TimeInQuarantine; setting it from
        ' local time would shift the result by the UTC offset.
        Me.FirstFailureTime = DateTime.UtcNow
        Me.InitialErrorMessage = errorMessage
        ' TimeSinceLastTest treats this MinValue as meaning "never tested", so keep the two in
        ' step.
        Me.LastRecoveryTest = DateTime.MinValue
        Me.RecoveryTestCount = 0
        Me.ConsecutiveRecoveryFailures = 0
        Me.ConsecutiveRecoverySuccesses = 0
        Me.LastRecoveryTestDurationMs = 0
    End Sub

    ''' <summary>
    ''' Name of the quarantined tag
    ''' </summary>
    Public Property TagName As String

    ''' <summary>
    ''' When the tag first entered quarantine due to BAD quality
    ''' </summary>
    Public Property FirstFailureTime As DateTime

    ''' <summary>
    ''' When the last recovery test was performed
    ''' </summary>
    Public Property LastRecoveryTest As DateTime

    ''' <summary>
    ''' Total number of recovery tests performed
    ''' </summary>
    Public Property RecoveryTestCount As Integer

    ''' <summary>
    ''' Number of consecutive recovery test failures
    ''' </summary>
    Public Property ConsecutiveRecoveryFailures As Integer

    ''' <summary>
    ''' Number of consecutive recovery test successes
    ''' </summary>
    Public Property ConsecutiveRecoverySuccesses As Integer

    ''' <summary>
    ''' Original error message that caused quarantine
    ''' </summary>
    Public Property InitialErrorMessage As String

    ''' <summary>
    ''' Duration of the last recovery test in milliseconds
    ''' </summary>
    Public Property LastRecoveryTestDurationMs As Double

    ''' <summary>
    ''' Time elapsed since entering quarantine
    ''' </summary>
    Public ReadOnly Property TimeInQuarantine As TimeSpan
        Get
            Return DateTime.UtcNow - Me.FirstFailureTime
        End Get
    End Property

    ''' <summary>
    ''' Time elapsed since last recovery test
    ''' </summary>
    Public ReadOnly Property TimeSinceLastTest As TimeSpan
        Get
            ' MinValue marks a tag that has never been tested, and it then reports zero. This
            ' looks the same as a test that has only just run, so use RecoveryTestCount to
            ' tell the two apart.
            If Me.LastRecoveryTest = DateTime.MinValue Then Return TimeSpan.Zero
            Return DateTime.UtcNow - Me.LastRecoveryTest
        End Get
    End Property

    ''' <summary>
    ''' Whether this tag is ready for recovery (passed initial recovery threshold)
    ''' </summary>
    Public ReadOnly Property IsReadyForRecovery As Boolean
        Get
            ' Two successes in a row are needed, the same count UpdateQuality needs to return
            ' a tag to Good. Any failed test in between restarts the count.
            Return Me.ConsecutiveRecoverySuccesses >= 2
        End Get
    End Property

    ''' <summary>
    ''' String representation of bad tag info
    ''' </summary>
    Public Overrides Function ToString() As String
        ' The time is shown in hours to one decimal place, so 90 minutes in quarantine shows
        ' as "1.5h".
        Return $"{Me.TagName}: {Me.TimeInQuarantine.TotalHours:F1}h quarantined, {Me.RecoveryTestCount} tests"
    End Function
End Class

''' <summary>
''' Statistics about bad tag recovery testing
''' </summary>
Public Class RecoveryStatistics
    ''' <summary>
    ''' Timestamp of the statistics
    ''' </summary>
    Public Property Timestamp As DateTime

    ''' <summary>
    ''' Total number of tags currently in quarantine
    ''' </summary>
    Public Property TotalBadTags As Integer

    ''' <summary>
    ''' Number of tags tested in the last recovery cycle
    ''' </summary>
    Public Property TagsTested As Integer

    ''' <summary>
    ''' Number of tags that recovered in the last cycle
    ''' </summary>
    Public Property TagsRecovered As Integer

    ''' <summary>
    ''' Number of tags that failed recovery in the last cycle
    ''' </summary>
    Public Property TagsFailedRecovery As Integer

    ''' <summary>
    ''' Duration of recovery testing in milliseconds
    ''' </summary>
    Public Property TestDurationMs As Double

    ''' <summary>
    ''' Average time tags spend in quarantine
    ''' </summary>
    Public Property AverageTimeInQuarantine As Double

    ''' <summary>
    ''' Maximum time any tag has spent in quarantine
    ''' </summary>
    Public Property LongestTimeInQuarantine As Double

    ''' <summary>
    ''' Total number of recovery tests performed all time
    ''' </summary>
    Public Property TotalRecoveryTests As Integer

    ''' <summary>
    ''' Duration of quarantine monitoring session in hours
    ''' </summary>
    Public Property SessionDurationHours As Double

    ''' <summary>
    ''' Recovery success rate for the last cycle
    ''' </summary>
    Public ReadOnly Property RecoveryRate As Double
        Get
            ' With no tags tested this returns 0 instead of dividing by zero. Otherwise it is
            ' a percentage, so 3 recovered of 4 tested gives 75.0.
            If Me.TagsTested = 0 Then Return 0.0
            Return (CDbl(Me.TagsRecovered) / CDbl(Me.TagsTested)) * 100.0
        End Get
    End Property

    ''' <summary>
    ''' Rate of recovery tests per second
    ''' </summary>
    Public ReadOnly Property TestsPerSecond As Double
        Get
            If Me.TestDurationMs = 0 Then Return 0.0
            ' Test time is in milliseconds, so it is scaled up to seconds: 12 tags tested in
            ' 400 ms gives 12 / 400 * 1000 = 30 per second. A zero duration returns 0.
            Return Me.TagsTested / Me.TestDurationMs * 1000.0
        End Get
    End Property

    ''' <summary>
    ''' String representation of recovery statistics
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"Recovery: {Me.TagsRecovered}/{Me.TagsTested} ({Me.RecoveryRate:F1}%), {Me.TotalBadTags} quarantined"
    End Function
End Class

Public Class ProcessMemoryContext
    Public Property ProcessWorkingSetMB As Double

    ''' <summary>
    ''' Current GC reserved managed heap size in MB.
    ''' Useful as gross managed heap sanity check (NOT exact managed attribution due to GC heap/segment rounding).
    ''' </summary>
    Public Property ProcessManagedHeapMB As Double
End Class

''' <summary>
''' Simplified diagnostic memory statistics for driver monitoring
''' Provides essential memory insights without overhead
''' </summary>
Public Class MemoryStatistics
    ''' <summary>
    ''' Timestamp when statistics were collected
    ''' </summary>
    Public Property Timestamp As DateTime = DateTime.UtcNow

    ''' <summary>
    ''' Current process working set memory in megabytes (physical RAM usage)
    ''' </summary>
    Public Property WorkingSetMemoryMB As Double

    ''' <summary>
    ''' Current .NET managed heap memory in megabytes
    ''' </summary>
    Public Property ManagedHeapMemoryMB As Double

    ''' <summary>
    ''' Private memory usage in megabytes (process private bytes)
    ''' </summary>
    Public Property PrivateMemoryMB As Double

    ''' <summary>
    ''' Virtual memory usage in megabytes
    ''' </summary>
    Public Property VirtualMemoryMB As Double

    ''' <summary>
    ''' Current platform information
    ''' </summary>
    Public Property Platform As String = "Unknown"

    ''' <summary>
    ''' Platform-specific memory measurement notes
    ''' </summary>
    Public Property PlatformNotes As String = ""

    ''' <summary>
    ''' Flag indicating if platform has limited memory measurement capabilities
    ''' </summary>
    Public Property IsLimitedPlatform As Boolean

    ''' <summary>
    ''' Garbage collection count for generation 0
    ''' </summary>
    Public Property Gen0Collections As Integer

    ''' <summary>
    ''' Garbage collection count for generation 1
    ''' </summary>
    Public Property Gen1Collections As Integer

    ''' <summary>
    ''' Garbage collection count for generation 2
    ''' </summary>
    Public Property Gen2Collections As Integer

    ''' <summary>
    ''' Total garbage collection count across all generations
    ''' </summary>
    Public Property TotalCollections As Integer

    ''' <summary>
    ''' Detailed driver memory breakdown by component
    ''' </summary>
    Public Property DriverMemoryInfo As DriverMemoryInfo

    ''' <summary>
    ''' Process-wide memory context (logging/monitoring only; NOT used for estimator/adaptive health gating)
    ''' </summary>
    Public Property ProcessContext As ProcessMemoryContext

    ''' <summary>
    ''' Current memory health status assessment
    ''' </summary>
    Public Property MemoryHealthStatus As MemoryHealthStatus

    ''' <summary>
    ''' Typed driver-attributed total memory estimate in MB.
    ''' </summary>
    Public Property DriverEstimatedTotalMB As Double

    ''' <summary>
    ''' Typed driver-attributed native/private byte estimate in MB.
    ''' </summary>
    Public Property DriverNativeEstimatedMB As Double

    ''' <summary>
    ''' Actual host working set in MB.
    ''' </summary>
    Public Property ActualProcessWorkingSetMB As Double

    ''' <summary>
    ''' Actual process private bytes / commit charge in MB.
    ''' </summary>
    Public Property ActualProcessPrivateMB As Double

    ''' <summary>
    ''' Approximate process-level total allocation rate in bytes/sec.
    ''' </summary>
    Public Property AllocationChurnBytesPerSec As Double

    ''' <summary>
    ''' Configured slow-growth trend window in hours.
    ''' </summary>
    Public Property GrowthWindowHours As Double

    ''' <summary>
    ''' Active trend counts for driver-attributed and actual-process lanes.
    ''' </summary>
    Public Property TrendCounts As MemoryTrendCounts

    ''' <summary>
    ''' Sum of the managed collection counts of all generations
    ''' </summary>
    Public ReadOnly Property TotalManagedCollections As Integer
        Get
            ' This is worked out from the three generation counts, separately from
            ' TotalCollections, which is set on its own, so the two values may differ.
            Return Me.Gen0Collections + Me.Gen1Collections + Me.Gen2Collections
        End Get
    End Property

    ''' <summary>
    ''' Overall memory pressure level (calculated)
    ''' </summary>
    Public ReadOnly Property MemoryPressureLevel As MemoryPressureLevel
        Get
            ' Only the actual process working set is used here, not the driver estimate or
            ' WorkingSetMemoryMB. The limits are strict, so exactly 2000 MB is Medium, exactly
            ' 1000 MB is Low, and an unset value of 0 is Low.
            If Me.ActualProcessWorkingSetMB > 2000 Then
                Return Global.EvviRen.MemoryPressureLevel.High
            ElseIf Me.ActualProcessWorkingSetMB > 1000 Then
                Return Global.EvviRen.MemoryPressureLevel.Medium
            Else
                Return Global.EvviRen.MemoryPressureLevel.Low
            End If
        End Get
    End Property

    ''' <summary>
    ''' Simple string representation for logging
    ''' </summary>
    Public Overrides Function ToString() As String
        ' M is the managed heap and N is the driver's native estimate, both in MB to one
        ' decimal place. ProcWS is the whole process working set, not the part of it used by
        ' the driver.
        Return $"DriverEst={DriverEstimatedTotalMB:F1}MB (M{ManagedHeapMemoryMB:F1}/N{DriverNativeEstimatedMB:F1}) | ProcWS={ActualProcessWorkingSetMB:F1}MB"
    End Function
End Class
