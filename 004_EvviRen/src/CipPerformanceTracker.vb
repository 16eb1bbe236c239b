Imports System

''' <summary>
''' Keeps running totals of tags requested and received, and raises PerformanceDegraded when
''' retrieval falls below a threshold.
''' </summary>
Public Class CipPerformanceTracker
    Private _operationCount As Integer = 0
    Private _successCount As Integer = 0
    Private _totalTagsRequested As Integer = 0
    Private _totalTagsReceived As Integer = 0

    Public Event PerformanceDegraded(ByVal efficiency As Double, ByVal reason As String)

    ' Calculate current efficiency as percentage
    Public ReadOnly Property CurrentEfficiency As Double
        Get
            ' With no requests yet, efficiency reads as 100 so no alert fires before any data
            ' exists.
            If _totalTagsRequested = 0 Then Return 100.0
            ' Example: 45 of 50 tags received gives 90.0.
            Return Math.Min((_totalTagsReceived / CDbl(_totalTagsRequested)) * 100.0, 100.0)
        End Get
    End Property

    ' Track successful operation with efficiency metrics
    Public Sub RecordSuccessfulOperation(ByVal tagCount As Integer, ByVal resultCount As Integer, ByVal operationTime As Double)
        _operationCount += 1
        _successCount += 1

        ' Make sure we never count MORE results than requested
        Dim validResultCount = Math.Min(resultCount, tagCount)

        ' Track total tags processed
        _totalTagsRequested += tagCount
        ' Received is capped at requested, so the running totals never push CurrentEfficiency
        ' above 100.
        _totalTagsReceived += validResultCount

        ' Calculate efficiency with safeguard
        Dim efficiency = If(tagCount > 0, (validResultCount / CDbl(tagCount)) * 100.0, 100.0)
        efficiency = Math.Min(efficiency, 100.0) ' Cap at 100%

        ' Alert if efficiency drops below threshold
        If efficiency < 90.0 Then
            RaiseEvent PerformanceDegraded(efficiency, $"Tag retrieval efficiency dropped to {efficiency:F1}%")
        End If
    End Sub

    ' Track failed operation
    Public Sub RecordFailedOperation(ByVal tagCount As Integer, ByVal errorType As String, ByVal operationTime As Double)
        _operationCount += 1
        ' Failures add requested tags but no received tags, so each one lowers the running
        ' efficiency.
        _totalTagsRequested += tagCount

        ' Alert if errors significantly impact efficiency
        If CurrentEfficiency < 80.0 Then
            RaiseEvent PerformanceDegraded(CurrentEfficiency, $"CIP errors reduced efficiency to {CurrentEfficiency:F1}%")
        End If
    End Sub

    ' Reset metrics (useful when reconnecting)
    Public Sub ResetEfficiencyTracking()
        _totalTagsRequested = 0
        _totalTagsReceived = 0
        _operationCount = 0
        _successCount = 0
    End Sub

    ' Get efficiency details for diagnostic output
    Public Function GetEfficiencyDetails() As String
        ' Success rate shows 100 when no operations have been recorded.
        Return $"Efficiency: {CurrentEfficiency:F1}% | Requested: {_totalTagsRequested} | Received: {_totalTagsReceived} | Operations: {_operationCount} | Success Rate: {If(_operationCount > 0, (_successCount / CDbl(_operationCount)) * 100.0, 100.0):F1}%"
    End Function
End Class
