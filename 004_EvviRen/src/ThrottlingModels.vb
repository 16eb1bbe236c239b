' Plain data holders for throttling: threshold sets, timed performance snapshots, per-group
' throttle states and analyses, and a status object that bundles lists of them. None of the
' classes has logic or initializers, so numbers start at zero, dates at DateTime.MinValue, and
' strings, lists and object references at Nothing.
#Region "Throttling Models"

''' <summary>
''' Four severity cut-offs each for response time and success rate, and three each for efficiency,
''' CIP error count and tag throughput; only the error counts are Integer.
''' </summary>
Public Class ThrottleThresholds
    Public Property ResponseTime_Normal As Double
    Public Property ResponseTime_Warning As Double
    Public Property ResponseTime_Critical As Double
    Public Property ResponseTime_Emergency As Double

    Public Property SuccessRate_Normal As Double
    Public Property SuccessRate_Warning As Double
    Public Property SuccessRate_Critical As Double
    Public Property SuccessRate_Emergency As Double

    Public Property EfficiencyWarning As Double
    Public Property EfficiencyCritical As Double
    Public Property EfficiencyEmergency As Double

    Public Property CipErrors_Warning As Integer
    Public Property CipErrors_Critical As Integer
    Public Property CipErrors_Emergency As Integer

    Public Property TagThroughput_Warning As Double
    Public Property TagThroughput_Critical As Double
    Public Property TagThroughput_Emergency As Double
End Class

''' <summary>
''' One timed measurement of polling health; SuccessRate and TagsPerSecond are stored as set, not
''' computed here from TotalTags and GoodTags.
''' </summary>
Public Class ThrottlePerformanceSnapshot
    Public Property ThrottleTimestamp As DateTime
    Public Property TotalTags As Integer
    Public Property GoodTags As Integer
    Public Property SuccessRate As Double
    Public Property TagsPerSecond As Double
    Public Property ActivePollingGroups As Integer
    Public Property AverageResponseTime As Double
    Public Property CipErrorCount As Integer
    Public Property BadTagsInRecovery As Integer
End Class

''' <summary>
''' OriginalRate sits beside ThrottledRate so a group's pre-throttle polling rate is still held
''' after the rate is changed.
''' </summary>
Public Class GroupThrottleState
    Public Property OriginalRate As Integer
    Public Property ThrottledRate As Integer
    Public Property ThrottleLevel As ThrottleLevel
    Public Property AppliedTime As DateTime
End Class

Public Class ThrottlingStatus
    Public Property IsActive As Boolean
    Public Property CurrentLevel As ThrottleLevel
    Public Property IntelligentStatusText As String
    Public Property LastAdjustment As DateTime
    Public Property AffectedGroups As Integer

    ''' <summary>
    ''' These lists have no initializer, so they are Nothing until a caller assigns one; calling Add
    ''' before that throws NullReferenceException.
    ''' </summary>
    Public Property ThrottledGroupDetails As List(Of GroupThrottleState)
    Public Property PerformanceHistory As List(Of ThrottlePerformanceSnapshot)

    Public Property CurrentThresholds As ThrottleThresholds

    Public Property IsPerformanceCalculationPaused As Boolean
    Public Property SystemStabilizationWaitSeconds As Integer

    Public Property PauseReason As String
    Public Property WeightedEfficiency As Double

    Public Property LowEfficiencyStreak As Integer
    Public Property RecoveryStreak As Integer

    Public Property GroupAnalyses As List(Of ThrottlingGroupAnalysis)
End Class

Public Class ThrottleCipErrorEvent
    Public Property ErrorTimestamp As DateTime
    Public Property ErrorMessage As String
End Class

''' <summary>
''' Friend, so visible only inside this assembly; it shares most fields with ThrottlingGroupAnalysis
''' but also holds theoretical and actual figures, a cost metric and a recent-change flag.
''' </summary>
Friend Class GroupPressureInfo
    Public Property GroupId As Integer
    Public Property PollingRate As Integer
    Public Property TagCount As Integer
    Public Property Theoretical As Double
    Public Property Actual As Double
    Public Property Efficiency As Double
    Public Property CostMetric As Double
    Public Property CostShare As Double
    Public Property IsThrottled As Boolean
    Public Property HasRecentChange As Boolean
    Public Property OriginalRate As Integer
    Public Property ConnectionHealthy As Boolean
    Public Property Pressure As Double
End Class

''' <summary>
''' Public per-group result with separate original and current rates in milliseconds beside
''' PollingRateMs.
''' </summary>
Public Class ThrottlingGroupAnalysis
    Public Property GroupId As Integer
    Public Property PollingRateMs As Integer
    Public Property OriginalRateMs As Integer
    Public Property CurrentRateMs As Integer
    Public Property TagCount As Integer
    Public Property Efficiency As Double
    Public Property CostShare As Double
    Public Property IsThrottled As Boolean
    Public Property Pressure As Double
    Public Property ConnectionHealthy As Boolean
End Class

#End Region
