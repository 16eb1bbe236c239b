''' <summary>
''' Holds a payload array, a connection flag starting True, and a concurrent queue.
''' </summary>
Public Class ClassAlarmLogSendThread
    Friend alarmLogData() As Object

    Friend SyncConnection As Boolean = True
    Friend queueSyncMessages As New System.Collections.Concurrent.ConcurrentQueue(Of Object)()
End Class
