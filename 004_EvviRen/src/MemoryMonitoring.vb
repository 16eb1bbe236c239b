' Keeps per-type object counts and byte estimates, and analyses a stream of memory readings for
' leak risk. MemoryGrowthAnalyzer receives each reading through AddMemoryDataPoint, which puts it
' into three time-windowed queues, drops expired entries, then recomputes cached weighted averages
' and regression slopes. GetGrowthAnalysis packages those cached figures, and
' DetectMemoryLeakPattern compares them against thresholds derived from a tag count. It returns
' the resulting risk level, reasons and advice. ObjectLifetimeTracker works independently and
' guards each of its two dictionaries with its own lock.
Imports System.Runtime
Imports System.Threading

''' <summary>
''' Provides detailed memory usage analysis and tracking capabilities
''' </summary>
Public Class MemorySnapshot
    Public Property Timestamp As DateTime
    ''' <summary>
    ''' Measured in bytes, whereas the analyzer below works in megabytes.
    ''' </summary>
    Public Property ManagedMemoryBytes As Long
    Public Property Gen0Collections As Integer
    Public Property Gen1Collections As Integer
    Public Property Gen2Collections As Integer
    Public Property TagCount As Integer
    Public Property PollingGroupCount As Integer
    Public Property DisposableObjectCount As Integer
    Public Property EventHandlerCount As Integer
End Class

''' <summary>
''' Tracks object lifetime for memory leak detection
''' </summary>
Public Class ObjectLifetimeTracker
    Implements IDisposable

    ''' <summary>
    ''' Live count per type name; an entry exists only while its count is above zero.
    ''' </summary>
    Private ReadOnly _trackedObjects As New Dictionary(Of String, Integer)()
    ''' <summary>
    ''' Running byte total per type name; it changes only through Estimate and resets only in
    ''' StopTracking.
    ''' </summary>
    Private ReadOnly _memoryEstimates As New Dictionary(Of String, Long)()

    ''' <summary>
    ''' Has no effect: Track and Estimate record from construction onward, whether or not this is
    ''' called.
    ''' </summary>
    Public Sub StartTracking()
    End Sub

    ''' <summary>
    ''' Each dictionary is cleared under its own lock, so a reader running between the two steps can
    ''' see counts already cleared while the estimates remain.
    ''' </summary>
    Public Sub StopTracking()
        SyncLock _trackedObjects
            _trackedObjects.Clear()
        End SyncLock
        SyncLock _memoryEstimates
            _memoryEstimates.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The first call for a name creates its entry with a count of 1.
    ''' </summary>
    Public Sub Track(objectType As String)
        SyncLock _trackedObjects
            If _trackedObjects.ContainsKey(objectType) Then
                _trackedObjects(objectType) += 1
            Else
                _trackedObjects(objectType) = 1
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Calls for an unknown name are ignored, and the entry is removed on reaching zero, so a count
    ''' never goes negative.
    ''' </summary>
    Public Sub Untrack(objectType As String)
        SyncLock _trackedObjects
            If _trackedObjects.ContainsKey(objectType) Then
                _trackedObjects(objectType) -= 1
                If _trackedObjects(objectType) <= 0 Then
                    _trackedObjects.Remove(objectType)
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The Integer amount is widened and added to a Long total; a negative amount lowers the total.
    ''' </summary>
    Public Sub Estimate(objectType As String, bytes As Integer)
        SyncLock _memoryEstimates
            If _memoryEstimates.ContainsKey(objectType) Then
                _memoryEstimates(objectType) += bytes
            Else
                _memoryEstimates(objectType) = bytes
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns 0 both for an unknown name and for one whose count has fallen to zero and been
    ''' removed.
    ''' </summary>
    Public Function GetObjectCount(objectType As String) As Integer
        SyncLock _trackedObjects
            Return If(_trackedObjects.ContainsKey(objectType), _trackedObjects(objectType), 0)
        End SyncLock
    End Function

    Public Function GetEstimatedMemoryUsage(objectType As String) As Long
        SyncLock _memoryEstimates
            Return If(_memoryEstimates.ContainsKey(objectType), _memoryEstimates(objectType), 0L)
        End SyncLock
    End Function

    ''' <summary>
    ''' Clears both tables only; the instance can still be used afterward.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopTracking()
    End Sub
End Class

''' <summary>
''' Detects memory growth patterns and potential leaks
''' </summary>
Public Class MemoryGrowthAnalyzer
    ''' <summary>
    ''' The same data point instance is enqueued in all three queues in call order, so each queue
    ''' runs from oldest at the front to newest at the back.
    ''' </summary>
    Private ReadOnly _shortTermHistory As New Queue(Of MemoryDataPoint)()
    Private ReadOnly _mediumTermHistory As New Queue(Of MemoryDataPoint)()
    Private ReadOnly _longTermHistory As New Queue(Of MemoryDataPoint)()

    ' Analysis windows in minutes
    Private ReadOnly _shortTermWindowMinutes As Integer = 15
    ''' <summary>
    ''' The windows nest at 15, 60 and 240 minutes, so the long-term queue always holds every point
    ''' that is in the other two.
    ''' </summary>
    Private ReadOnly _mediumTermWindowMinutes As Integer = 60
    Private ReadOnly _longTermWindowMinutes As Integer = 240

    ''' <summary>
    ''' These cached results are refreshed only by AddMemoryDataPoint, never on read.
    ''' </summary>
    Private _shortTermAverage As Double = 0.0
    Private _mediumTermAverage As Double = 0.0
    Private _longTermAverage As Double = 0.0

    Private _shortTermTrend As Double = 0.0
    Private _mediumTermTrend As Double = 0.0
    Private _longTermTrend As Double = 0.0

    Public ReadOnly Property ShortTermCount As Integer
        Get
            Return _shortTermHistory.Count
        End Get
    End Property

    Public ReadOnly Property MediumTermCount As Integer
        Get
            Return _mediumTermHistory.Count
        End Get
    End Property

    Public ReadOnly Property LongTermCount As Integer
        Get
            Return _longTermHistory.Count
        End Get
    End Property

    ''' <summary>
    ''' Add a memory data point for analysis
    ''' </summary>
    Public Sub AddMemoryDataPoint(memoryMB As Double, tagCount As Integer)
        ' The timestamp is taken here, so the caller cannot supply or backdate a reading's time.
        Dim dataPoint As New MemoryDataPoint With {
            .Timestamp = DateTime.UtcNow,
            .MemoryMB = memoryMB,
            .TagCount = tagCount
        }

        ' Add to all histories
        _shortTermHistory.Enqueue(dataPoint)
        _mediumTermHistory.Enqueue(dataPoint)
        _longTermHistory.Enqueue(dataPoint)

        ' Clean up old data points outside analysis windows
        CleanupHistories()

        ' Update running averages and trends
        UpdateRunningAverages()
        UpdateTrendAnalysis()
    End Sub

    ''' <summary>
    ''' Removes from the front only while the head is strictly older than its window, which relies
    ''' on the oldest-first order. Pruning happens only when a point is added, so after an idle gap
    ''' stale points remain until the next reading.
    ''' </summary>
    Private Sub CleanupHistories()
        Dim now = DateTime.UtcNow

        ' Clean short-term history
        While _shortTermHistory.Count > 0 AndAlso
              (now - _shortTermHistory.Peek().Timestamp).TotalMinutes > _shortTermWindowMinutes
            _shortTermHistory.Dequeue()
        End While

        ' Clean medium-term history
        While _mediumTermHistory.Count > 0 AndAlso
              (now - _mediumTermHistory.Peek().Timestamp).TotalMinutes > _mediumTermWindowMinutes
            _mediumTermHistory.Dequeue()
        End While

        ' Clean long-term history
        While _longTermHistory.Count > 0 AndAlso
              (now - _longTermHistory.Peek().Timestamp).TotalMinutes > _longTermWindowMinutes
            _longTermHistory.Dequeue()
        End While
    End Sub

    Private Sub UpdateRunningAverages()
        ' Calculate weighted averages (more recent data gets higher weight)
        _shortTermAverage = CalculateWeightedAverage(_shortTermHistory)
        _mediumTermAverage = CalculateWeightedAverage(_mediumTermHistory)
        _longTermAverage = CalculateWeightedAverage(_longTermHistory)
    End Sub

    ''' <summary>
    ''' Weights depend on a point's position in the queue, not its age. Example: readings 100, 110
    ''' and 120 get weights of about 0.819, 0.905 and 1, which gives 301.4 / 2.724 ≈ 110.7, above
    ''' the plain mean of 110.
    ''' </summary>
    Private Function CalculateWeightedAverage(history As Queue(Of MemoryDataPoint)) As Double
        If history.Count = 0 Then Return 0.0

        Dim totalWeight = 0.0
        Dim weightedSum = 0.0
        Dim historyArray = history.ToArray()

        ' More recent points get higher weight
        For i = 0 To historyArray.Length - 1
            ' The newest point gets weight 1, and each older position multiplies the weight by
            ' e^-0.1, about 0.905.
            Dim weight = Math.Exp(-0.1 * (historyArray.Length - 1 - i)) ' Exponential decay
            weightedSum += historyArray(i).MemoryMB * weight
            totalWeight += weight
        Next

        Return If(totalWeight > 0, weightedSum / totalWeight, 0.0)
    End Function

    Private Sub UpdateTrendAnalysis()
        _shortTermTrend = CalculateTrendSlope(_shortTermHistory)
        _mediumTermTrend = CalculateTrendSlope(_mediumTermHistory)
        _longTermTrend = CalculateTrendSlope(_longTermHistory)
    End Sub

    Private Function CalculateTrendSlope(history As Queue(Of MemoryDataPoint)) As Double
        ' With fewer than five points the slope is reported as 0, so early or sparse windows
        ' appear flat to the leak checks.
        If history.Count < 5 Then Return 0.0 ' Need minimum data points

        ' Use linear regression to calculate trend slope
        Dim points = history.ToArray()
        Dim n = points.Length

        ' Convert timestamps to numeric values (hours from first point)
        Dim baseTime = points(0).Timestamp
        Dim x = New Double(n - 1) {}
        Dim y = New Double(n - 1) {}

        For i = 0 To n - 1
            ' Using hours from the first point as x makes the slope come out in MB per hour.
            x(i) = (points(i).Timestamp - baseTime).TotalHours
            y(i) = points(i).MemoryMB
        Next

        ' Calculate linear regression slope
        ' slope = (n * sum(xy) - sum(x) * sum(y)) / (n * sum(x^2) - sum(x)^2)

        Dim sumX = 0.0, sumY = 0.0, sumXY = 0.0, sumX2 = 0.0
        For i = 0 To n - 1
            sumX += x(i)
            sumY += y(i)
            sumXY += x(i) * y(i)
            sumX2 += x(i) * x(i)
        Next

        Dim denominator = n * sumX2 - sumX * sumX
        ' When readings are close together in time, the x values are tiny and the denominator
        ' falls under the threshold, so 0 is returned instead of an unstable slope.
        If Math.Abs(denominator) < 0.0001 Then Return 0.0

        ' Example: readings at 0, 1, 2, 3 and 4 hours with 100, 102, 104, 106 and 108 MB give
        ' (5·1060 − 10·520) / (5·30 − 100) = 100 / 50 = 2 MB per hour.
        Dim slope = (n * sumXY - sumX * sumY) / denominator
        Return slope ' MB per hour
    End Function

    ''' <summary>
    ''' Get detailed growth analysis
    ''' </summary>
    Public Function GetGrowthAnalysis() As MemoryGrowthAnalysis
        ' Averages and trends reflect the last add, while the counts read the queues now. The
        ' counts are wrapped in an anonymous type stored as Object.
        Return New MemoryGrowthAnalysis With {
            .ShortTermAverageMB = _shortTermAverage,
            .MediumTermAverageMB = _mediumTermAverage,
            .LongTermAverageMB = _longTermAverage,
            .ShortTermTrendMBPerHour = _shortTermTrend,
            .MediumTermTrendMBPerHour = _mediumTermTrend,
            .LongTermTrendMBPerHour = _longTermTrend,
            .DataPointCounts = New With {
                .ShortTerm = _shortTermHistory.Count,
                .MediumTerm = _mediumTermHistory.Count,
                .LongTerm = _longTermHistory.Count
            },
            .AnalysisTimestamp = DateTime.UtcNow
        }
    End Function

    ''' <summary>
    ''' Detect potential memory leak patterns
    ''' </summary>
    Public Function DetectMemoryLeakPattern(tagCount As Integer) As MemoryLeakRisk
        Dim analysis = GetGrowthAnalysis()
        Dim riskFactors = New List(Of String)()
        Dim riskLevel = MemoryLeakRiskLevel.Low

        ' Check for sustained growth trend
        Dim expectedGrowthRate = Math.Max(5.0, tagCount * 0.01) ' 1% of tag count or minimum 5MB/hr

        ' Example: 2000 tags give an expected rate of max(5, 20) = 20 MB/hr, so a long-term slope
        ' above 40 is High and one above 20 is Medium. For 100 tags the 5 MB/hr minimum applies.
        If analysis.LongTermTrendMBPerHour > expectedGrowthRate * 2 Then
            riskFactors.Add($"Persistent long-term growth: {analysis.LongTermTrendMBPerHour:F2}MB/hr")
            riskLevel = MemoryLeakRiskLevel.High
        ElseIf analysis.LongTermTrendMBPerHour > expectedGrowthRate Then
            riskFactors.Add($"Moderate long-term growth: {analysis.LongTermTrendMBPerHour:F2}MB/hr")
            riskLevel = Math.Max(riskLevel, MemoryLeakRiskLevel.Medium)
        End If

        ' Check for accelerating growth
        If analysis.ShortTermTrendMBPerHour > 0 AndAlso
           analysis.MediumTermTrendMBPerHour > 0 AndAlso
           analysis.LongTermTrendMBPerHour > 0 Then

            ' This check applies only when all three slopes are positive. Example: a long-term
            ' slope of 4 and a short-term slope of 7 exceed 4 × 1.5 = 6 and are flagged.
            If analysis.ShortTermTrendMBPerHour > analysis.LongTermTrendMBPerHour * 1.5 Then
                riskFactors.Add("Accelerating growth pattern detected")
                riskLevel = Math.Max(riskLevel, MemoryLeakRiskLevel.Medium)
            End If
        End If

        ' Check for unusual memory levels relative to tag count
        Dim dataPointCounts = analysis.DataPointCounts
        ' Reads the anonymous LongTerm count by reflection; the baseline comparison runs only with
        ' more than 10 long-term points.
        If CInt(dataPointCounts.GetType().GetProperty("LongTerm").GetValue(dataPointCounts)) > 10 Then
            Dim baselineMemory = analysis.LongTermAverageMB
            Dim recentMemory = analysis.ShortTermAverageMB

            ' Example: a long-term average of 200 MB and a short-term average of 260 MB give 30%,
            ' which is Medium. A non-positive baseline yields 0%, which adds no factor.
            Dim memoryIncreasePercent = If(baselineMemory > 0, (recentMemory - baselineMemory) / baselineMemory * 100, 0.0)

            If memoryIncreasePercent > 50 Then
                riskFactors.Add($"Memory increased {memoryIncreasePercent:F1}% from baseline")
                riskLevel = Math.Max(riskLevel, MemoryLeakRiskLevel.High)
            ElseIf memoryIncreasePercent > 25 Then
                riskFactors.Add($"Memory increased {memoryIncreasePercent:F1}% from baseline")
                riskLevel = Math.Max(riskLevel, MemoryLeakRiskLevel.Medium)
            End If
        End If

        Return New MemoryLeakRisk With {
            .RiskLevel = riskLevel,
            .RiskFactors = riskFactors,
            .GrowthAnalysis = analysis,
            .RecommendedAction = GetRecommendedAction(riskLevel, riskFactors)
        }
    End Function

    ''' <summary>
    ''' The Case Else text is returned for any value other than the three named levels.
    ''' </summary>
    Private Function GetRecommendedAction(riskLevel As MemoryLeakRiskLevel, riskFactors As List(Of String)) As String
        Select Case riskLevel
            Case MemoryLeakRiskLevel.Low
                Return "Continue normal monitoring"
            Case MemoryLeakRiskLevel.Medium
                Return "Increase monitoring frequency and consider GC optimization"
            Case MemoryLeakRiskLevel.High
                Return "Investigate immediately - potential memory leak detected"
            Case Else
                Return "Monitor system"
        End Select
    End Function
End Class

''' <summary>
''' Data point for memory monitoring
''' </summary>
Public Class MemoryDataPoint
    ''' <summary>
    ''' Always UTC, because AddMemoryDataPoint sets it from DateTime.UtcNow.
    ''' </summary>
    Public Property Timestamp As DateTime
    Public Property MemoryMB As Double
    Public Property TagCount As Integer
End Class

''' <summary>
''' Analysis of memory growth patterns
''' </summary>
Public Class MemoryGrowthAnalysis
    Public Property ShortTermAverageMB As Double
    Public Property MediumTermAverageMB As Double
    Public Property LongTermAverageMB As Double
    Public Property ShortTermTrendMBPerHour As Double
    Public Property MediumTermTrendMBPerHour As Double
    Public Property LongTermTrendMBPerHour As Double
    ''' <summary>
    ''' Holds an anonymous object with ShortTerm, MediumTerm and LongTerm counts, so callers must
    ''' read it by reflection or late binding, as DetectMemoryLeakPattern does.
    ''' </summary>
    Public Property DataPointCounts As Object
    Public Property AnalysisTimestamp As DateTime
End Class

''' <summary>
''' Memory leak risk assessment
''' </summary>
Public Class MemoryLeakRisk
    Public Property RiskLevel As MemoryLeakRiskLevel
    ''' <summary>
    ''' Messages appear in the order the checks run: long-term growth, then acceleration, then the
    ''' increase from baseline.
    ''' </summary>
    Public Property RiskFactors As List(Of String)
    Public Property GrowthAnalysis As MemoryGrowthAnalysis
    Public Property RecommendedAction As String
End Class
