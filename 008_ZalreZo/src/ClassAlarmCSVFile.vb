' Queues alarm log records and writes them out on a background timer, so callers of WriteValues
' never wait on file I/O. WriteValues wraps its arguments in a ClassCSVAlarmLogData and enqueues
' it. Every second the timer callback drains the queue, calling WriteDataToFile on each item and
' keeping its result as FileState. ClearValues discards pending records by replacing the queue.
Option Explicit On
Option Strict On
Friend Class ClassAlarmCSVFile

#Region "Splitters"

#Region "Variables"

    ''' <summary>
    ''' Holds the result of the most recent write, so it reflects only the last record drained.
    ''' </summary>
    Private m_FileState As FileStateTypes
    Private m_DataQueue As New System.Collections.Concurrent.ConcurrentQueue(Of Object)
    ''' <summary>
    ''' Set while a drain runs, so a tick that fires before the previous drain finishes returns
    ''' without doing anything.
    ''' </summary>
    Private m_InProcessValues As Boolean = False

#End Region

#Region "Properties"

#Region "ReadOnly"

    Public ReadOnly Property [FileState]() As FileStateTypes
        Get
            Return Me.m_FileState
        End Get
    End Property

#End Region

#End Region

#Region "Timers"

    ''' <summary>
    ''' Created with an infinite due time and period, so it stays idle until Init starts it.
    ''' </summary>
    Private ProcessValuesTimer As New System.Threading.Timer(AddressOf ProcessValues, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

#End Region

#Region "Constructors"

    Public Sub New()
        Me.Init()
    End Sub

    Private Sub Init()

        ' First tick one second after construction, then every second after that.
        ProcessValuesTimer.Change(1000, 1000)

    End Sub

#End Region

    Friend Sub WriteValues(ByVal Name As String, ByVal PathForCSVFileName As String, ByVal CSVFileName As String, ByVal AppendDateToCSVFileName As Boolean, ByVal AppendHourToCSVFileName As Boolean, ByVal AppendMinuteToCSVFileName As Boolean, ByVal Values() As Object)
        SyncLock Me.m_DataQueue
            Me.m_DataQueue.Enqueue(New ClassCSVAlarmLogData(Name, PathForCSVFileName, CSVFileName, AppendDateToCSVFileName, AppendHourToCSVFileName, AppendMinuteToCSVFileName, Values))
        End SyncLock
    End Sub

    Private Sub ProcessValues(ByVal state As Object)
        If Not (Me.m_InProcessValues) Then
            Me.m_InProcessValues = True
            Try
                ' Holding the queue lock for the whole drain makes WriteValues and ClearValues
                ' wait until every queued record has been written.
                SyncLock Me.m_DataQueue
                    If Not (Me.m_DataQueue.Count < 1) Then
                        While (Me.m_DataQueue.Count > 0)
                            Dim ClassData As ClassCSVAlarmLogData
                            Dim obj As Object = Nothing
                            Me.m_DataQueue.TryDequeue(obj)
                            ClassData = CType(obj, ClassCSVAlarmLogData)
                            Me.m_FileState = ClassData.WriteDataToFile
                        End While
                    End If
                End SyncLock
            Catch ex As Exception

            End Try
            ' Reset whether or not a write threw. An exception ends the drain early, and any
            ' records still queued wait for the next tick.
            Me.m_InProcessValues = False
        End If
    End Sub

    Friend Sub ClearValues()
        Try
            SyncLock Me.m_DataQueue
                ' Any records queued but not yet drained are dropped.
                Me.m_DataQueue = New System.Collections.Concurrent.ConcurrentQueue(Of Object)
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub

#End Region

End Class
