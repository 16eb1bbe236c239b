''' <summary>
''' Execute starts SendData on a thread-pool task, and Done reports when it has finished; the
''' constructor sets Done to True, and SendData sets it True again on both of its paths.
''' </summary>
Public Class ClassDataLogSendThread
    Friend Done As Boolean = False
    Friend Failed As Boolean = False
    Friend SyncConnection As Boolean = False
    Friend dataLogData As Object()
    Friend queueSyncMessages As New Collections.Concurrent.ConcurrentQueue(Of Object)
    Public Sub New()
        Me.Done = True
    End Sub

    Friend Sub Execute()
        ' Execute returns without waiting for the task, so completion can only be seen through
        ' Done.
        Task.Run(Sub()
                     ' Start Thread
                     SendData()
                 End Sub)

    End Sub

    Public Sub SendData()
        ' dataLogData must be assigned before SendData runs; for an empty array GetLength(0) is 0,
        ' so the method exits early.
        If dataLogData.GetLength(0) < 1 Then
            Done = True
            Exit Sub
        End If

        Done = True
    End Sub

End Class
