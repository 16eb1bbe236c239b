' Tracks recent quality readings per tag and picks a polling strategy from tag count and
' performance metrics. TagQualityHistory reads current and previous quality from a bounded queue.
' AdaptivePollingEngine keeps a bounded log of execution times and delays.
Imports System.Collections.Concurrent

Public Class TagQualityHistory
    Private ReadOnly _tagName As String
    Private _qualityHistory As New Queue(Of TagQuality)
    Private ReadOnly _maxHistorySize As Integer = 10

    Public Sub New(tagName As String)
        _tagName = tagName
    End Sub

    ''' <summary>
    ''' Appends the newest reading, then drops the oldest until at most ten remain, so the queue's
    ''' last element is the current quality.
    ''' </summary>
    Public Sub UpdateQuality(quality As TagQuality)
        _qualityHistory.Enqueue(quality)
        While _qualityHistory.Count > _maxHistorySize
            _qualityHistory.Dequeue()
        End While
    End Sub

    Public Function GetPreviousQuality() As TagQuality
        ' With fewer than two readings there is no earlier value, so Good is returned, as
        ' GetCurrentQuality does for an empty history.
        If _qualityHistory.Count >= 2 Then
            Return _qualityHistory.ElementAt(_qualityHistory.Count - 2)
        Else
            Return TagQuality.Good
        End If
    End Function

    Public Function GetCurrentQuality() As TagQuality
        If _qualityHistory.Count > 0 Then
            Return _qualityHistory.Last()
        Else
            Return TagQuality.Good
        End If
    End Function
End Class

Public Class AdaptivePollingEngine
    Private ReadOnly _basePollingRate As Integer
    Private _adaptationHistory As New Queue(Of (Double, Integer))

    Public Sub New(basePollingRate As Integer)
        _basePollingRate = basePollingRate
    End Sub

    Public Function OptimizeForConfiguration(tagCount As Integer, performance As PerformanceMetrics) As PollingStrategy
        ' Checks run in order, so 1200 tags with a 0.5 error rate yields Conservative, not
        ' Emergency.
        If tagCount > 1000 OrElse performance.AverageResponseTime > 5000 Then
            Return PollingStrategy.Conservative
        ElseIf performance.ErrorRate > 0.1 Then
            Return PollingStrategy.Emergency
        Else
            Return PollingStrategy.Optimized
        End If
    End Function

    Public Sub RecordAdaptation(executionTime As Double, adaptiveDelay As Integer)
        _adaptationHistory.Enqueue((executionTime, adaptiveDelay))
        ' Only the 50 most recent pairs are kept.
        While _adaptationHistory.Count > 50
            _adaptationHistory.Dequeue()
        End While
    End Sub
End Class

Public Class PerformanceMetrics
    Public Property AverageResponseTime As Double
    Public Property ErrorRate As Double
End Class
