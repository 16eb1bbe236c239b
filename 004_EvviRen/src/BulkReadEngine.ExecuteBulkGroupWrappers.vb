' Routes a bulk group read into ExecuteBulkGroupWithCipMonitoringTimed through two thin wrappers:
' one passes no timing object, and the other first takes a slot from a caller-supplied
' SemaphoreSlim, so its count caps concurrent group reads. The results and qualities dictionaries
' are passed through unchanged.
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Collections.Concurrent

Partial Public Class BulkReadEngine
    Implements IDisposable

    ' ================================================================
    '  ENGINE: ExecuteBulkGroupWithCipMonitoring
    '  Reads a bulk group through the timed engine without timing.
    ' ================================================================
    Private Async Function ExecuteBulkGroupWithCipMonitoring(group As BulkGroup,
                                                                  results As ConcurrentDictionary(Of String, Object),
                                                                  qualities As ConcurrentDictionary(Of String, TagQuality)) As Task
        ' Passing Nothing as the timing argument selects the untimed use of the same engine.
        Await ExecuteBulkGroupWithCipMonitoringTimed(group, results, qualities, Nothing)
    End Function

    ''' <summary>
    ''' ENGINE 1A — Concurrency-controlled with timing
    ''' </summary>
    Private Async Function ExecuteBulkGroupWithSemaphoreTimed(group As BulkGroup,
                                                                   results As ConcurrentDictionary(Of String, Object),
                                                                   qualities As ConcurrentDictionary(Of String, TagQuality),
                                                                   semaphore As SemaphoreSlim,
                                                                   timing As BulkReadTiming) As Task
        ' The wait sits outside the Try, so a wait that throws never releases a slot it did not
        ' take.
        Await semaphore.WaitAsync()
        Try
            ' Pure passthrough to Engine 1
            Await ExecuteBulkGroupWithCipMonitoringTimed(group, results, qualities, timing)
        Finally
            ' Releasing in Finally returns the slot even when the engine throws, so the semaphore
            ' count does not drain.
            semaphore.Release()
        End Try
    End Function

End Class
