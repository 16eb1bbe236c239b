' Holds the data types a driver monitor uses to report estimated memory use, memory health, leak
' checks and throughput. MemoryTrend keeps MemorySample points in a rolling window measured
' against the current UTC time, and DetectLeak compares the oldest and newest of them to fill a
' MemoryLeakInfo. DriverMemorySizingConstants holds per-type byte estimates that Adapt nudges
' toward observed sizes by exponential smoothing. The performance classes derive labels, colours
' and rates from raw counters on read, so they store no derived state.
Imports System.Collections.Concurrent

#Region "Memory Monitoring Types"

''' <summary>
''' Driver memory overhead breakdown
''' </summary>
Public Class DriverMemoryInfo
    ' Raw counts
    Public Property PollingGroupCount As Integer
    Public Property TotalTagCount As Integer
    Public Property BadTagCount As Integer
    Public Property NativeHandleCount As Integer

    ' Memory estimates
    Public Property EstimatedTagMemoryMB As Double
    Public Property EstimatedNativeMemoryMB As Double
    Public Property EventHandlerCount As Integer
    Public Property BufferMemoryMB As Double

    ' Total
    Public ReadOnly Property EstimatedTotalDriverMemoryMB As Double
        Get
            ' Only the three MB estimates are summed; EventHandlerCount and NativeHandleCount are
            ' counts and add nothing to the total.
            Return EstimatedTagMemoryMB + EstimatedNativeMemoryMB + BufferMemoryMB
        End Get
    End Property

    ' Diagnostics
    Public ReadOnly Property MemoryPerTag As Double
        Get
            ' Converts the MB total to KB before dividing, so 2 MB over 1000 tags gives 2048 /
            ' 1000 = 2.048 KB per tag; zero tags yields 0 instead of a division by zero.
            Return If(TotalTagCount = 0, 0, (EstimatedTotalDriverMemoryMB * 1024) / TotalTagCount)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"Driver Memory: {EstimatedTotalDriverMemoryMB:F2}MB ({MemoryPerTag:F1}KB/tag), {NativeHandleCount} handles"
    End Function
End Class

''' <summary>
''' Memory health assessment
''' </summary>
Public Class MemoryHealthStatus
    Public Property OverallHealth As MemoryHealth
    Public Property Warnings As New List(Of String)
    Public Property Recommendations As New List(Of String)
    Public Property CriticalIssues As New List(Of String)
    ''' <summary>
    ''' Defaults to the moment the status object is created, in UTC.
    ''' </summary>
    Public Property LastAssessment As DateTime = DateTime.UtcNow

    Public ReadOnly Property HasIssues As Boolean
        Get
            ' Recommendations are ignored here, so a status with only recommendations reports no
            ' issues.
            Return Warnings.Count > 0 OrElse CriticalIssues.Count > 0
        End Get
    End Property

    Public ReadOnly Property IssueCount As Integer
        Get
            Return Warnings.Count + CriticalIssues.Count
        End Get
    End Property

    Public Function GetHealthSummary() As String
        ' The health value is shown by its enum name in upper case, followed by the count of
        ' warnings plus critical issues.
        Dim healthStr As String = OverallHealth.ToString().ToUpper()
        If HasIssues Then
            Return $"{healthStr} ({IssueCount} issues detected)"
        Else
            Return $"{healthStr} - No issues detected"
        End If
    End Function
End Class

''' <summary>
''' Memory leak detection information
''' </summary>
Public Class MemoryLeakInfo
    Public Property StartTime As DateTime
    Public Property EndTime As DateTime
    Public Property InitialMemoryMB As Double
    Public Property FinalMemoryMB As Double
    Public Property TagCountChange As Integer
    Public Property LeakSuspected As Boolean
    Public Property LeakRateMBPerHour As Double

    Public ReadOnly Property MemoryGrowthMB As Double
        Get
            Return FinalMemoryMB - InitialMemoryMB
        End Get
    End Property

    Public ReadOnly Property TestDuration As TimeSpan
        Get
            Return EndTime - StartTime
        End Get
    End Property

    Public ReadOnly Property GrowthPerTag As Double
        Get
            ' With no net tag change the whole growth is returned rather than dividing by zero, so
            ' the value is MB per tag only when the count moved.
            Return If(TagCountChange = 0, MemoryGrowthMB, MemoryGrowthMB / TagCountChange)
        End Get
    End Property
End Class

''' <summary>
''' Memory event arguments
''' </summary>
Public Class MemoryEventArgs
    Inherits EventArgs

    Public Property EventType As MemoryEventType
    Public Property Message As String
    Public Property MemoryStatistics As MemoryStatistics
    ''' <summary>
    ''' Stamped in UTC when the event object is built, not when it is raised.
    ''' </summary>
    Public Property Timestamp As DateTime = DateTime.UtcNow

    Public Sub New(eventType As MemoryEventType, message As String, stats As MemoryStatistics)
        Me.EventType = eventType
        Me.Message = message
        Me.MemoryStatistics = stats
    End Sub
End Class

''' <summary>
''' Memory trend tracking
''' </summary>
Public Class MemoryTrend
    Public Property Samples As New List(Of MemorySample)
    ''' <summary>
    ''' Read again on every AddSample, so a new window size takes effect at the next sample.
    ''' </summary>
    Public Property WindowSizeMinutes As Integer = 30

    Public Sub AddSample(memoryMB As Double, tagCount As Integer)
        Samples.Add(New MemorySample(memoryMB, tagCount))

        ' Prune old samples
        Dim cutoff = DateTime.UtcNow.AddMinutes(-WindowSizeMinutes)
        ' The cutoff is measured from the current UTC time rather than the newest sample, and
        ' pruning happens only when a sample is added, so stale samples stay until the next call.
        Samples.RemoveAll(Function(s) s.Timestamp < cutoff)
    End Sub

    Public Function DetectLeak() As MemoryLeakInfo
        ' Needs at least 10 samples left after pruning; callers get Nothing until then and must
        ' check for it.
        If Samples.Count < 10 Then Return Nothing

        Dim firstSample = Samples.First()
        Dim lastSample = Samples.Last()

        Dim memoryChange = lastSample.MemoryMB - firstSample.MemoryMB
        Dim timeChange = lastSample.Timestamp - firstSample.Timestamp
        Dim tagChange = lastSample.TagCount - firstSample.TagCount

        ' Samples sharing one timestamp give a zero span, so the rate falls back to 0 rather than
        ' dividing by zero.
        Dim leakRate = If(timeChange.TotalHours > 0, memoryChange / timeChange.TotalHours, 0)
        ' All three tests must pass: 60 MB of growth over 2 hours is 30 MB/h, above 25, and above
        ' 50 MB total; with 1000 tags at the end, up to 100 added tags still counts. Absolute
        ' values mean a steep drop is flagged too, and any fall in tag count passes the third
        ' test.
        Dim leakSuspected = Math.Abs(leakRate) > 25 AndAlso Math.Abs(memoryChange) > 50 AndAlso tagChange <= lastSample.TagCount * 0.1

        Return New MemoryLeakInfo With {
            .StartTime = firstSample.Timestamp,
            .EndTime = lastSample.Timestamp,
            .InitialMemoryMB = firstSample.MemoryMB,
            .FinalMemoryMB = lastSample.MemoryMB,
            .TagCountChange = tagChange,
            .LeakSuspected = leakSuspected,
            .LeakRateMBPerHour = leakRate
        }
    End Function
End Class

''' <summary>
''' Memory sample point
''' </summary>
Public Class MemorySample
    ''' <summary>
    ''' Each sample is timed at construction, which is what AddSample's pruning compares against.
    ''' </summary>
    Public Property Timestamp As DateTime = DateTime.UtcNow
    Public Property MemoryMB As Double
    Public Property TagCount As Integer

    Public Sub New(memoryMB As Double, tagCount As Integer)
        Me.MemoryMB = memoryMB
        Me.TagCount = tagCount
    End Sub
End Class

''' <summary>
''' Configurable constants for driver memory estimation
''' </summary>
Public Class DriverMemorySizingConstants
    ''' <summary>
    ''' Starting byte estimates per data type; Adapt changes only these type sizes, never the
    ''' overhead constants below.
    ''' </summary>
    Public Property DintBytes As Integer = 48
    Public Property RealBytes As Integer = 48
    Public Property BoolBytes As Integer = 8
    Public Property IntBytes As Integer = 32
    Public Property StrBaseBytes As Integer = 64
    Public Property TimerElementBytes As Integer = 56

    ''' <summary>
    ''' Fixed overheads that Adapt never changes.
    ''' </summary>
    Public Property TagObjectOverheadBytes As Integer = 32
    Public Property PollingGroupBaseBytes As Integer = 256
    Public Property PerTagInGroupBytes As Integer = 16
    Public Property BadTagOverheadBytes As Integer = 64

    ''' <summary>
    ''' Smoothing factor for adaptation (0.0 = never adapt, 1.0 = jump to observed)
    ''' </summary>
    Public Property SmoothingFactor As Double = 0.15

    Public Sub Adapt(dataType As PlcDataType, observedBytes As Integer)
        Dim adapter = Function(oldVal As Integer) As Integer
                          ' Moves the old value a fraction of the way to the observed one: 48 with
                          ' 68 observed at 0.15 gives 48 + CInt(3.0) = 51. CInt rounds, so a gap
                          ' of 3 bytes or less (3 × 0.15 = 0.45) rounds to 0 and the value stops
                          ' moving.
                          Return oldVal + CInt((observedBytes - oldVal) * SmoothingFactor)
                      End Function

        ' Only five types adapt; timer elements and any other data type fall through unchanged.
        Select Case dataType
            Case PlcDataType.DINT
                Me.DintBytes = adapter(Me.DintBytes)
            Case PlcDataType.REAL
                Me.RealBytes = adapter(Me.RealBytes)
            Case PlcDataType.BOOL
                Me.BoolBytes = adapter(Me.BoolBytes)
            Case PlcDataType.INT
                Me.IntBytes = adapter(Me.IntBytes)
            Case PlcDataType.STR
                Me.StrBaseBytes = adapter(Me.StrBaseBytes)
        End Select
    End Sub
End Class

''' <summary>
''' Tag count data class for detailed memory analysis
''' </summary>
Public Class MemoryTrendCounts
    Public Property ShortTerm As Integer
    Public Property MediumTerm As Integer
    Public Property LongTerm As Integer
End Class

#End Region

#Region "Performance Monitoring Types"

''' <summary>
''' Performance tracking for driver throughput
''' </summary>
Public Class PerformanceSnapshot
    Public Property Timestamp As DateTime
    Public Property CurrentTagsPerSecond As Double
    Public Property TotalTags As Integer
    Public Property GoodTags As Integer
    Public Property QualityRate As Double
    Public Property ActivePollingGroups As Integer
    Public Property BadTagsInRecovery As Integer
    Public Property LifetimeStats As LifetimeStats

    Public ReadOnly Property PerformanceLevel As String
        Get
            ' Thresholds are inclusive, so exactly 4000 tags/sec is Good and anything under 2000
            ' is Below Target.
            Return If(CurrentTagsPerSecond >= 6000, "Excellent",
                     If(CurrentTagsPerSecond >= 4000, "Good",
                     If(CurrentTagsPerSecond >= 2000, "Acceptable", "Below Target")))
        End Get
    End Property

    Public ReadOnly Property PerformanceLevelColor As String
        Get
            ' Keyed on the label strings above, so renaming a label sends it to the red Case Else
            ' colour.
            Select Case PerformanceLevel
                Case "Excellent" : Return "#4CAF50"
                Case "Good" : Return "#2196F3"
                Case "Acceptable" : Return "#FF9800"
                Case Else : Return "#F44336"
            End Select
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"Performance: {CurrentTagsPerSecond:F1} tags/sec ({PerformanceLevel}), {QualityRate:F1}% quality"
    End Function
End Class

''' <summary>
''' Lifetime performance statistics
''' </summary>
Public Class LifetimeStats
    Public Property TotalBatchesProcessed As Long
    Public Property TotalTagUpdatesProcessed As Long
    Public Property TotalBytesProcessed As Long
    Public Property UptimeHours As Double
    Public Property AverageTagsPerSecond As Double

    Public ReadOnly Property ThroughputMBPerHour As Double
        Get
            ' Divides bytes by 1024 × 1024 to get MB, then by hours: 1 GiB over 2 hours gives 512
            ' MB/h; zero uptime returns 0.
            Return If(UptimeHours > 0, (TotalBytesProcessed / (1024 * 1024)) / UptimeHours, 0.0)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return $"Lifetime: {TotalTagUpdatesProcessed:N0} tags, {AverageTagsPerSecond:F1} tags/sec avg, {UptimeHours:F1}h uptime"
    End Function
End Class

''' <summary>
''' Network efficiency metrics
''' </summary>
Public Class NetworkEfficiencyMetrics
    Public Property TotalPacketsProcessed As Long
    Public Property TotalBytesTransferred As Long
    Public Property AverageResponseTimeMs As Double
    Public Property PacketLossRate As Double
    Public Property CompressionRatio As Double
    Public ReadOnly Property EfficiencyRating As String
        Get
            ' Each tier needs both the response-time and loss tests to pass, so 4 ms with a 0.02
            ' loss rate misses Excellent and lands on Good.
            Return If(AverageResponseTimeMs < 5 AndAlso PacketLossRate < 0.01, "Excellent",
                     If(AverageResponseTimeMs < 10 AndAlso PacketLossRate < 0.05, "Good",
                     If(AverageResponseTimeMs < 20 AndAlso PacketLossRate < 0.1, "Acceptable", "Needs Improvement")))
        End Get
    End Property
End Class

#End Region
