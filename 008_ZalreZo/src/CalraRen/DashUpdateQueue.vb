' Runs dashboard updates that arrive concurrently one at a time, in arrival order, on a
' thread-pool worker. Add enqueues a DashUpdateJob and starts a worker when none is running.
' ProcessJobs drains the queue, stores each result in its job and signals the job's AutoResetEvent
' so the waiting caller can read result.
Imports Microsoft.AspNetCore.Mvc
Imports Newtonsoft.Json.Linq
Imports System.Threading

Namespace CalraRen
Friend Class DashUpdateJob
    Friend session As WebRESTSession
    Friend data As JToken
    Friend action As String
    Friend result As IActionResult
    Friend arev As AutoResetEvent
    Public Sub New(s As WebRESTSession, d As JToken, a As String)
        session = s
        data = d
        action = a
        arev = New AutoResetEvent(False)
    End Sub
End Class

Friend Class DashUpdateQueue
    Dim jobs As New Queue(Of DashUpdateJob)
    ''' <summary>
    ''' True while a worker is draining the queue; it is read and written only under the jobs lock.
    ''' </summary>
    Dim queued As Boolean = False
    'come in async, we need to complete one at a time in order
    Public Function Add(s As WebRESTSession, d As JToken, a As String) As DashUpdateJob
        SyncLock jobs
            Dim j As New DashUpdateJob(s, d, a)
            jobs.Enqueue(j)
            If Not queued Then
                queued = True
                ThreadPool.UnsafeQueueUserWorkItem(AddressOf ProcessJobs, Nothing)
            End If
            Return j
        End SyncLock
    End Function
    Private Sub ProcessJobs(ignored As Object)
        Do While True
            SyncLock jobs
                If jobs.Count = 0 Then
                    queued = False
                    Exit Do
                Else
                    Dim j As DashUpdateJob = jobs.Dequeue
                    Try
                        ' The lock is held while the update runs, so any Add call waits until the
                        ' current job finishes.
                        j.result = DashboardControllerCore.UpdateDashboard(j.session, j.data, j.action).Result
                    Catch ex As Exception
                        j.result = New ObjectResult(ex)
                        ThreadPool.UnsafeQueueUserWorkItem(AddressOf ProcessJobs, Nothing)
                    Finally
                        ' Signaling in Finally releases the caller waiting on arev even when the
                        ' update throws, in which case result holds the exception.
                        j.arev.Set()
                    End Try

                End If
            End SyncLock
        Loop
    End Sub
End Class
End Namespace
