' Declares the event handler signatures for the partial PollingGroupManager and adds helper
' classes for planning, validation and metrics. IntelligentTagDistribution turns a list of tag
' requests into a DistributionPlan with one group per polling rate, and flags existing polling
' groups holding more than 400 tags. ConfigurationValidator warns when many boolean array elements
' are requested. PollingPerformanceMonitor keeps success counters and reports them as percentages.
' The classes share no state and hand results back as plain data objects.
Option Strict On

Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices

Partial Public Class PollingGroupManager
    Implements IDisposable

    ''' <summary>
    ''' Handlers attached to the manager's events must match these parameter lists exactly.
    ''' </summary>
    Public Delegate Sub BadTagDetectedEventHandler(tagName As String, reason As String)
    Public Delegate Sub BadTagRecoveredEventHandler(tagName As String)
    Public Delegate Sub BadTagStatisticsEventHandler(stats As RecoveryStatistics)
    Public Delegate Sub BulkAdmissionCompletedEventHandler(result As BulkAdmissionResult)
    Public Delegate Sub BulkAdmissionProgressEventHandler(processed As Integer, total As Integer, phase As String, message As String)
    Public Delegate Sub BulkAdmissionStartedEventHandler(total As Integer)
    Public Delegate Sub DebugEventHandler(message As String)
    Public Delegate Sub ErrorEventHandler(message As String, ex As Exception)
    Public Delegate Sub InfoEventHandler(message As String)
    Public Delegate Sub InvalidTagsDiscardedEventHandler(count As Integer, reason As String)
    Public Delegate Sub TagsRejectedEventHandler(rejected As List(Of String), reason As String)
    Public Delegate Sub WarningEventHandler(message As String)

End Class

''' <summary>
''' Distributes tag requests into polling groups by polling rate
''' </summary>
Public Class IntelligentTagDistribution

    Public Event Info(message As String)
    Public Event Warning(message As String)
    Public Event ConfigurationOptimized(optimizationType As String, details As String)

    ''' <summary>
    ''' Buckets requests by PollingRate, so three tags at 100 ms and one at 500 ms give two
    ''' DistributionGroups holding three tags and one tag, each marked Optimized. An empty list
    ''' gives an empty plan.
    ''' </summary>
    Public Function CreateOptimalDistribution(tagRequests As List(Of TagRequest), existingGroups As ConcurrentDictionary(Of Integer, PollingGroup)) As DistributionPlan
        Dim plan As New DistributionPlan()
        Dim rateGroups As Dictionary(Of Integer, List(Of TagRequest))

        Try
            ' GroupBy yields distinct keys, so ToDictionary cannot hit a duplicate key here. A
            ' Nothing list throws, and the Catch below turns that into a warning.
            rateGroups = tagRequests.GroupBy(Function(t) t.PollingRate).ToDictionary(Function(g) g.Key, Function(g) g.ToList())

            For Each kvp In rateGroups
                plan.DistributionGroups.Add(New DistributionGroup With {
                    .PollingRate = kvp.Key,
                    .Tags = kvp.Value,
                    .RecommendedStrategy = PollingStrategy.Optimized
                })
            Next

        Catch ex As Exception
            ' Exceptions do not reach the caller. The plan returned holds whatever groups were
            ' added before the failure.
            RaiseEvent Warning($"Error creating distribution plan: {ex.Message}")
        End Try

        Return plan
    End Function

    Public Function AnalyzeCurrentDistribution(existingGroups As ConcurrentDictionary(Of Integer, PollingGroup)) As List(Of OptimizationRecommendation)
        Dim recommendations As New List(Of OptimizationRecommendation)()

        Try
            ' Enumerating ConcurrentDictionary.Values works on a snapshot, so groups added or
            ' removed by other threads during the loop do not throw.
            For Each grp In existingGroups.Values
                ' The check is strictly greater than: a 400-tag group passes, while a 401-tag
                ' group gets a SplitLargeGroup recommendation.
                If grp.TagCount > 400 Then
                    recommendations.Add(New OptimizationRecommendation With {
                        .OptimizationType = OptimizationType.SplitLargeGroup,
                        .PollingRate = grp.PollingRate,
                        .Details = $"Group has {grp.TagCount} tags, optimal is ≤400 (real-time splitting will handle this)"
                    })
                End If
            Next

        Catch ex As Exception
            RaiseEvent Warning($"Error analyzing current distribution: {ex.Message}")
        End Try

        Return recommendations
    End Function

End Class

''' <summary>
''' Both lists start out empty rather than Nothing, so callers can add to them straight away.
''' </summary>
Public Class DistributionPlan
    Public Property DistributionGroups As List(Of DistributionGroup) = New List(Of DistributionGroup)()
    Public Property OptimizationsApplied As List(Of String) = New List(Of String)()
    Public Property RequiresPostOptimization As Boolean = False
End Class

Public Class DistributionGroup
    Public Property PollingRate As Integer
    Public Property Tags As List(Of TagRequest) = New List(Of TagRequest)()
    Public Property RecommendedStrategy As PollingStrategy = PollingStrategy.Optimized
End Class

Public Class OptimizationRecommendation
    Public Property OptimizationType As OptimizationType
    Public Property PollingRate As Integer
    Public Property Details As String
End Class

''' <summary>
''' Validates tag configuration before polling
''' </summary>
Public Class ConfigurationValidator

    Public Function ValidateTagConfiguration(tagRequests As List(Of TagRequest)) As ConfigurationValidation
        Dim validation As New ConfigurationValidation()

        ' Counts BOOL requests whose names contain "[", meaning array elements. A count of 101 or
        ' more adds a warning.
        Dim boolArrayCount As Integer = tagRequests.Where(Function(t) t.DataType = PlcDataType.BOOL AndAlso t.TagName.Contains("[")).Count()
        If boolArrayCount > 100 Then
            validation.Warnings.Add($"High boolean array count ({boolArrayCount}) may impact performance")
        End If

        ' Validity depends only on HasCriticalIssues, which this method leaves at its default
        ' False, so warnings alone never make a configuration invalid.
        validation.IsValid = Not validation.HasCriticalIssues
        Return validation
    End Function

End Class

''' <summary>
''' Defaults describe a valid configuration with no findings until a validator changes them.
''' </summary>
Public Class ConfigurationValidation
    Public Property IsValid As Boolean = True
    Public Property HasCriticalIssues As Boolean = False
    Public Property Warnings As List(Of String) = New List(Of String)()
    Public Property CriticalIssues As List(Of String) = New List(Of String)()
End Class

''' <summary>
''' Tracks polling performance rates
''' </summary>
Public Class PollingPerformanceMonitor
    Private _tagAdditionTimes As New Queue(Of Double)()
    Private _groupCreationSuccesses As Integer = 0
    Private _groupCreationTotal As Integer = 0
    Private _configValidationSuccesses As Integer = 0
    Private _configValidationTotal As Integer = 0

    ''' <summary>
    ''' Each call counts as one validation. It counts as a success only when every tag succeeded, so
    ''' 50 of 50 counts and 49 of 50 does not.
    ''' </summary>
    Public Sub RecordTagAddition(tagCount As Integer, successCount As Integer)
        _configValidationTotal += 1
        If successCount = tagCount Then
            _configValidationSuccesses += 1
        End If
    End Sub

    Public Function GetCurrentMetrics() As PerformanceMonitoringMetrics
        ' With no samples, the average is 0.0 and both rates are 100.0. VB's "/" on two Integers
        ' gives a Double, so 3 successes out of 4 calls reports 75.0.
        Return New PerformanceMonitoringMetrics With {
            .AverageTagAdditionTimeMs = If(_tagAdditionTimes.Count > 0, _tagAdditionTimes.Average(), 0.0),
            .GroupCreationSuccessRate = If(_groupCreationTotal > 0, _groupCreationSuccesses / _groupCreationTotal * 100, 100.0),
            .ConfigurationValidationRate = If(_configValidationTotal > 0, _configValidationSuccesses / _configValidationTotal * 100, 100.0)
        }
    End Function
End Class

Public Class PerformanceMonitoringMetrics
    Public Property AverageTagAdditionTimeMs As Double
    Public Property GroupCreationSuccessRate As Double
    Public Property ConfigurationValidationRate As Double
End Class
