' Collects CIP read errors by kind, keeping lifetime counters alongside per-kind event lists, and
' turns them into pattern reports and shrinking size limits for bulk read groups. The service
' error, invalid operation and group failure lists drop entries older than ten minutes whenever
' one is added, and the pattern checks count only entries within a recent window.
' RecordCriticalServiceError is the main feedback path: it logs the error, also counts it as an
' invalid operation exception, maps the tag count to a group type and cuts that type's limit
' through AdjustSizeBasedOnError. GetRecommendedMaxSizes then reports the new limits.
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Analyzes CIP communication errors to optimize bulk read operations and prevent resource overload
''' Tracks patterns, identifies trends, and helps prevent CIP Service Error 0x52 cascades
''' </summary>
Public Class CipErrorAnalyzer


    ''' <summary>
    ''' Raised on every fifth invalid operation exception and when more than ten service errors fall
    ''' within five minutes.
    ''' </summary>
    Public Event CriticalPatternDetected(pattern As String, recommendation As String)

    ''' <summary>
    ''' Raised only when a size limit actually drops; oldSize and newSize are the limits before and
    ''' after the drop.
    ''' </summary>
    Public Event DynamicSizeChanged(groupType As String, oldSize As Integer, newSize As Integer, reason As String)


    Private ReadOnly _serviceErrors As New List(Of CipErrorEvent)

    Private ReadOnly _partialTransfers As New List(Of CipErrorEvent)

    Private ReadOnly _bulkReadFailures As New List(Of CipErrorEvent)

    ''' <summary>
    ''' Holds the distinct array names passed to MarkBooleanArrayProblematic, so marking the same
    ''' array twice counts once; nothing in this class removes a name.
    ''' </summary>
    Private ReadOnly _problematicArrays As New HashSet(Of String)

    Private ReadOnly _riskFactors As New List(Of RiskFactor)

    Private ReadOnly _groupFailures As New List(Of GroupFailureEvent)

    Private ReadOnly _invalidOperationExceptions As New List(Of CipErrorEvent)

    Private ReadOnly _timeoutErrors As New List(Of CipErrorEvent)

    Private ReadOnly _readFailures As New List(Of CipErrorEvent)

    ''' <summary>
    ''' These are lifetime totals that nothing here resets, while the lists above hold the
    ''' individual events.
    ''' </summary>
    Public Property ServiceErrorCount As Integer = 0

    Public Property PartialTransferCount As Integer = 0

    Public Property BulkReadFailureCount As Integer = 0

    Public Property LastErrorTime As DateTime = DateTime.MinValue
    Public Property InvalidOperationExceptionCount As Integer = 0
    Public Property TimeoutErrorCount As Integer = 0
    Public Property ReadFailureCount As Integer = 0

    Public Sub RecordAttempt(groupType As String, tagCount As Integer)
    End Sub

    Public Sub RecordSuccess(groupType As String, tagCount As Integer, groupTime As Double)
    End Sub

    Public Sub RecordInvalidOperationException(tagName As String, errorMessage As String)
        InvalidOperationExceptionCount += 1
        LastErrorTime = DateTime.UtcNow


        ' Pruning before the add keeps this list to the last ten minutes, while
        ' InvalidOperationExceptionCount keeps the lifetime total.
        _invalidOperationExceptions.RemoveAll(Function(e) e.Timestamp <= DateTime.UtcNow.AddMinutes(-10))
        _invalidOperationExceptions.Add(New CipErrorEvent With {
            .Timestamp = DateTime.UtcNow,
            .TagCount = 1,
            .ErrorType = "INVALID_OPERATION_EXCEPTION",
            .GroupName = tagName
        })


        ' Uses the lifetime count, so the event fires at 5, 10, 15 and so on, however far apart
        ' those exceptions were.
        If InvalidOperationExceptionCount Mod 5 = 0 Then
            RaiseEvent CriticalPatternDetected("FREQUENT_INVALID_OPERATION_EXCEPTIONS",
                $"Recorded {InvalidOperationExceptionCount} InvalidOperationExceptions - investigate CIP communication")
        End If
    End Sub


    Public Sub RecordRiskFactor(riskType As String, value As Integer)

        _riskFactors.Add(New RiskFactor With {
            .RiskType = riskType,
            .Value = value,
            .Timestamp = DateTime.UtcNow
        })
    End Sub


    Public Sub RecordDataExtractionError(tagName As String, errorMessage As String)
    End Sub

    ''' <summary>
    ''' Unlike RecordCriticalServiceError, this adds to the shared service error list without
    ''' touching ServiceErrorCount or the size limits, though its entries still count toward both
    ''' service error pattern checks.
    ''' </summary>
    Public Sub RecordServiceError(groupName As String, elementCount As Integer, errorType As String)

        _serviceErrors.RemoveAll(Function(e) e.Timestamp <= DateTime.UtcNow.AddMinutes(-10))
        _serviceErrors.Add(New CipErrorEvent With {
            .Timestamp = DateTime.UtcNow,
            .TagCount = elementCount,
            .ErrorType = errorType,
            .GroupName = groupName
        })
    End Sub

    Public Sub RecordPartialTransfer(groupName As String, tagCount As Integer)
        PartialTransferCount += 1
        _partialTransfers.Add(New CipErrorEvent With {
            .Timestamp = DateTime.UtcNow,
            .TagCount = tagCount,
            .ErrorType = "PARTIAL_TRANSFER",
            .GroupName = groupName
        })
    End Sub

    Public Sub RecordFallbackUsed(fallbackType As String, reason As String)
    End Sub

    Public Sub RecordGroupFailure(groupType As String, tagCount As Integer, groupTimeMs As Double, errorMessage As String)

        Dim failureEvent As New GroupFailureEvent With {
            .GroupType = groupType,
            .TagCount = tagCount,
            .GroupTimeMs = groupTimeMs,
            .ErrorMessage = errorMessage,
            .Timestamp = DateTime.UtcNow
        }
        ' Applies the same ten-minute trim as the other timed lists, before the new failure is
        ' stored.
        _groupFailures.RemoveAll(Function(e) e.Timestamp <= DateTime.UtcNow.AddMinutes(-10))
        _groupFailures.Add(failureEvent)
    End Sub

    Public Sub MarkBooleanArrayProblematic(baseName As String)
        _problematicArrays.Add(baseName)
    End Sub

    ''' <summary>
    ''' Records a CIP Service Error 0x52 and shrinks the size of the affected group type
    ''' </summary>
    Public Sub RecordCriticalServiceError(tagCount As Integer, operationTimeMs As Double)
        ServiceErrorCount += 1
        LastErrorTime = DateTime.UtcNow
        _serviceErrors.RemoveAll(Function(e) e.Timestamp <= DateTime.UtcNow.AddMinutes(-10))
        _serviceErrors.Add(New CipErrorEvent With {
            .Timestamp = DateTime.UtcNow,
            .TagCount = tagCount,
            .OperationTimeMs = operationTimeMs,
            .ErrorType = "CIP_SERVICE_ERROR_0x52"
        })

        ' Each 0x52 error therefore also raises InvalidOperationExceptionCount and can trigger the
        ' every-fifth-exception event.
        RecordInvalidOperationException("SERVICE_ERROR", "CIP Service Error 0x52")


        ' A failed read of 40 tags maps to BOOLS, so on the first such error _currentBoolSize
        ' drops from 32 to 22.
        Dim groupType = DetermineGroupTypeFromTagCount(tagCount)
        AdjustSizeBasedOnError(groupType, $"CIP 0x52 Service Error with {tagCount} tags")


        ' Counts entries from this method and from RecordServiceError within five minutes; the
        ' eleventh such error raises the event, and every later one does too while the count stays
        ' above ten.
        Dim recentServiceErrors = _serviceErrors.Where(Function(e) e.Timestamp > DateTime.UtcNow.AddMinutes(-5)).Count()
        If recentServiceErrors > 10 Then
            RaiseEvent CriticalPatternDetected("FREQUENT_SERVICE_ERRORS", "Consider reducing bulk read sizes immediately")
        End If
    End Sub

    ''' <summary>
    ''' Determine group type based on tag count for dynamic adjustment
    ''' </summary>
    Private Function DetermineGroupTypeFromTagCount(tagCount As Integer) As String

        ' Cases are tried in order, so the largest threshold must come first. The thresholds sit
        ' below the starting group sizes (DINTS and REALS 150, BOOLS 32, INDIVIDUAL 25): 150 gives
        ' DINTS, 75 gives REALS, 32 gives BOOLS, and 25 or fewer, including zero and negatives,
        ' gives INDIVIDUAL.
        Select Case tagCount
            Case > 100
                Return "DINTS"
            Case > 50
                Return "REALS"
            Case > 25
                Return "BOOLS"
            Case Else
                Return "INDIVIDUAL"
        End Select
    End Function

    Public Sub RecordPartialTransferError(tagCount As Integer, operationTimeMs As Double)
        PartialTransferCount += 1
        ' Builds the same kind of event as RecordPartialTransfer, with timing but no group name,
        ' and both methods feed the same counter and list.
        _partialTransfers.Add(New CipErrorEvent With {
            .Timestamp = DateTime.UtcNow,
            .TagCount = tagCount,
            .OperationTimeMs = operationTimeMs,
            .ErrorType = "PARTIAL_TRANSFER"
        })
    End Sub

    Public Sub RecordTimeoutError(tagCount As Integer, operationTimeMs As Double)
        TimeoutErrorCount += 1
        _timeoutErrors.Add(New CipErrorEvent With {
            .Timestamp = DateTime.UtcNow,
            .TagCount = tagCount,
            .OperationTimeMs = operationTimeMs,
            .ErrorType = "TIMEOUT_ERROR"
        })
    End Sub

    Public Sub RecordGenericError(errorMessage As String, tagCount As Integer)
        ReadFailureCount += 1
        ' The error message is stored in GroupName.
        _readFailures.Add(New CipErrorEvent With {
            .Timestamp = DateTime.UtcNow,
            .TagCount = tagCount,
            .ErrorType = "GENERIC_ERROR",
            .GroupName = errorMessage
        })
    End Sub

    Public Function AnalyzeErrorPatterns() As List(Of CipErrorPattern)
        Dim patterns As New List(Of CipErrorPattern)
        Dim cutoffTime = DateTime.UtcNow.AddMinutes(-10)


        ' Uses a ten-minute window and a threshold of more than five, looser than the five-minute
        ' check in RecordCriticalServiceError.
        Dim recentServiceErrors = _serviceErrors.Where(Function(e) e.Timestamp > cutoffTime).Count()
        If recentServiceErrors > 5 Then
            patterns.Add(New CipErrorPattern With {
                .PatternType = "FREQUENT_SERVICE_ERRORS",
                .Count = recentServiceErrors,
                .TimeSpanMinutes = 10,
                .Severity = "CRITICAL"
            })
        End If

        ' The TimeSpanMinutes of 60 is only a label, because the set has no time bound.
        If _problematicArrays.Count > 0 Then
            patterns.Add(New CipErrorPattern With {
                .PatternType = "BOOLEAN_ARRAY_FAILURES",
                .Count = _problematicArrays.Count,
                .TimeSpanMinutes = 60,
                .Severity = "HIGH"
            })
        End If


        ' Nothing removes old partial transfer entries when they are added, so only this time
        ' filter limits what is counted.
        Dim recentPartialTransfers = _partialTransfers.Where(Function(e) e.Timestamp > cutoffTime).Count()
        If recentPartialTransfers > 10 Then
            patterns.Add(New CipErrorPattern With {
                .PatternType = "PARTIAL_TRANSFER_SPIKE",
                .Count = recentPartialTransfers,
                .TimeSpanMinutes = 10,
                .Severity = "HIGH"
            })
        End If

        Return patterns
    End Function

    Public Function GetProblematicBooleanArrays() As List(Of String)
        Return _problematicArrays.ToList()
    End Function

    Public Function GetRecommendedMaxSizes() As Dictionary(Of String, Integer)
        ' Returns a fresh dictionary of the current limits, so callers can't change the limits
        ' through it.
        Return New Dictionary(Of String, Integer) From {
            {"BOOLS", _currentBoolSize},
            {"DINTS", _currentDintSize},
            {"REALS", _currentRealSize},
            {"INDIVIDUAL", _currentIndividualSize}
        }
    End Function


    ''' <summary>
    ''' These are the starting limits; AdjustSizeBasedOnError lowers them in 30% steps to floors of
    ''' 8, 50, 50 and 10, and nothing in this class raises them again.
    ''' </summary>
    Private _currentBoolSize As Integer = 32
    Private _currentDintSize As Integer = 150
    Private _currentRealSize As Integer = 150
    Private _currentIndividualSize As Integer = 25


    Public Sub AdjustSizeBasedOnError(groupType As String, errorType As String)
        Try
            ' Matches the group type without regard to case; an unknown name changes nothing.
            Select Case groupType.ToUpper()
                Case "BOOLS"
                    If _currentBoolSize > 8 Then
                        Dim oldSize = _currentBoolSize
                        ' CInt rounds, so from 32 the BOOLS limit goes to 22, 15 and 10, then 7 is
                        ' raised to the floor of 8, after which the guard blocks further changes
                        ' and events.
                        _currentBoolSize = Math.Max(8, CInt(_currentBoolSize * 0.7))
                        RaiseEvent DynamicSizeChanged("BOOLS", oldSize, _currentBoolSize, errorType)
                    End If
                Case "DINTS"
                    If _currentDintSize > 50 Then
                        Dim oldSize = _currentDintSize
                        _currentDintSize = Math.Max(50, CInt(_currentDintSize * 0.7))
                        RaiseEvent DynamicSizeChanged("DINTS", oldSize, _currentDintSize, errorType)
                    End If
                Case "REALS"
                    If _currentRealSize > 50 Then
                        Dim oldSize = _currentRealSize
                        _currentRealSize = Math.Max(50, CInt(_currentRealSize * 0.7))
                        RaiseEvent DynamicSizeChanged("REALS", oldSize, _currentRealSize, errorType)
                    End If
                Case "INDIVIDUAL"
                    If _currentIndividualSize > 10 Then
                        Dim oldSize = _currentIndividualSize
                        _currentIndividualSize = Math.Max(10, CInt(_currentIndividualSize * 0.7))
                        RaiseEvent DynamicSizeChanged("INDIVIDUAL", oldSize, _currentIndividualSize, errorType)
                    End If
            End Select
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The counts are lifetime totals, while RecentPatterns reflects only the windows
    ''' AnalyzeErrorPatterns applies at the moment of the call.
    ''' </summary>
    Public Function GenerateComprehensiveReport() As CipAnalysisReport
        Return New CipAnalysisReport With {
            .ServiceErrors = ServiceErrorCount,
            .InvalidOperationExceptions = InvalidOperationExceptionCount,
            .TimeoutErrors = TimeoutErrorCount,
            .ReadFailures = ReadFailureCount,
            .PartialTransfers = PartialTransferCount,
            .BulkReadFailures = BulkReadFailureCount,
            .ProblematicArrays = _problematicArrays.Count,
            .RecentPatterns = AnalyzeErrorPatterns(),
            .GeneratedAt = DateTime.UtcNow,
            .ErrorBreakdown = GetErrorBreakdown()
        }
    End Function

    Public Function GetErrorBreakdown() As Dictionary(Of String, Integer)
        Return New Dictionary(Of String, Integer) From {
            {"InvalidOperationExceptions", InvalidOperationExceptionCount},
            {"ServiceErrors_0x52", ServiceErrorCount},
            {"TimeoutErrors", TimeoutErrorCount},
            {"ReadFailures", ReadFailureCount},
            {"PartialTransfers", PartialTransferCount}
        }
    End Function
End Class
