' Drives one trend chart from a System.Threading.Timer. The setters and HistorySelect change
' shared flags under m_Lock and call Schedule, which starts the timer at once or stops it. Each
' Tick copies those flags under the lock and then calls GetWebTrendData outside it: first an
' optional refresh or history request, then one data fetch, which ToTrendValues converts and
' TrendDataEvent raises. A history read stays pending until the answer carries any message other
' than the not-ready text; with Runtime off, the timer then stops.
Imports System.Threading

''' <summary>
''' One trend of a web client, fed from the engine's web trend data (OASWebComm.GetWebTrendData)
''' under its own chart instance. With Runtime on it registers its pens and rates and then fetches
''' the new samples every ChartRates.UpdateRate seconds; HistorySelect asks once for the samples of
''' a period and fetches them when they are ready. Each answer comes as TrendDataEvent.
''' </summary>
Friend Class ClassOASTrend

    Friend Event TrendDataEvent(ByVal TrendValues As ClassTrendValues, ByVal Id As String)

    ''' <summary>
    ''' Tick compares ResultMsg with this exact text, and any other message, including an empty one,
    ''' ends the pending history read.
    ''' </summary>
    Private Const HistoryNotReady As String = "History data not yet available."

    Private ReadOnly m_Id As String
    Private ReadOnly m_UserName As String
    Private ReadOnly m_EncryptedPassword As String
    ''' <summary>
    ''' Created once per instance and sent with every GetWebTrendData call, so all requests of this
    ''' trend carry the same chart instance.
    ''' </summary>
    Private ReadOnly m_ChartInstanceGUID As String = Guid.NewGuid.ToString
    Private ReadOnly m_Lock As New Object
    Private ReadOnly m_Timer As Timer
    ''' <summary>
    ''' Skips a tick that fires while an earlier one is still fetching.
    ''' </summary>
    Private m_InTick As Boolean = False

    Private m_Pens As Pen() = Array.Empty(Of Pen)()
    Private m_Runtime As Boolean = False
    ''' <summary>
    ''' Starts True so that the first live tick sends RefreshAllData; pen or ChartRates changes set
    ''' it again.
    ''' </summary>
    Private m_NeedsRefresh As Boolean = True
    Private m_HistoryPending As Boolean = False
    ''' <summary>
    ''' Asking for a history period is sent once, while polling for its result repeats on every tick
    ''' while m_HistoryPending holds.
    ''' </summary>
    Private m_HistoryRequested As Boolean = False
    Private m_HistoryStart As Date
    Private m_HistoryEnd As Date

    Friend ReadOnly ChartRates As New ChartRates

    Friend Sub New(ByVal Id As String, ByVal UserName As String, ByVal EncryptedPassword As String)
        m_Id = Id
        m_UserName = UserName
        m_EncryptedPassword = EncryptedPassword
        ' Any ChartRates change forces a RefreshAllData on the next live tick, but the timer
        ' period is only recomputed at the next Schedule call.
        AddHandler ChartRates.PropertyChanged, Sub(name As String) m_NeedsRefresh = True
        ' Created stopped, so nothing runs until Runtime or HistorySelect calls Schedule.
        m_Timer = New Timer(AddressOf Tick, Nothing, Timeout.Infinite, Timeout.Infinite)
    End Sub

    Friend Property Pens As Pen()
        Get
            Return m_Pens
        End Get
        Set(ByVal value As Pen())
            SyncLock m_Lock
                ' Nothing becomes an empty array, so Tick can read Length directly; with no pens,
                ' Tick fetches nothing.
                m_Pens = If(value, Array.Empty(Of Pen)())
                m_NeedsRefresh = True
            End SyncLock
        End Set
    End Property

    ''' <summary>On: live samples every UpdateRate seconds. Off: the trend stops (also a pending history read).</summary>
    Friend Property Runtime As Boolean
        Get
            Return m_Runtime
        End Get
        Set(ByVal value As Boolean)
            SyncLock m_Lock
                m_Runtime = value
                If value Then
                    ' Turning live updates on cancels any history read in progress.
                    m_HistoryPending = False
                    m_NeedsRefresh = True
                Else
                    m_HistoryPending = False
                End If
                Schedule()
            End SyncLock
        End Set
    End Property

    ''' <summary>Asks for the samples from StartTime to EndTime; they come as one TrendDataEvent.</summary>
    Friend Sub HistorySelect(ByVal StartTime As Date, ByVal EndTime As Date)
        SyncLock m_Lock
            ' Choosing a period ends live updates, and clearing m_HistoryRequested makes the next
            ' tick send HistoryRequest again.
            m_Runtime = False
            m_HistoryStart = StartTime
            m_HistoryEnd = EndTime
            m_HistoryPending = True
            m_HistoryRequested = False
            Schedule()
        End SyncLock
    End Sub

    Private Sub Schedule()
        If m_Runtime OrElse m_HistoryPending Then
            ' UpdateRate is in seconds with a floor of 100 ms: 2 gives 2000 ms, and 0 gives 100
            ' ms. A due time of 0 fires the first tick at once.
            Dim Period As Integer = CInt(Math.Max(100, ChartRates.UpdateRate * 1000))
            m_Timer.Change(0, Period)
        Else
            m_Timer.Change(Timeout.Infinite, Timeout.Infinite)
        End If
    End Sub

    Private Function Fetch(ByVal RequestType As String, ByVal Pens As Pen(), ByVal StartTime As Date, ByVal EndTime As Date) As Object()
        Dim Tags As String() = Pens.Select(Function(p) p.TagPath).ToArray()
        ' A pen without a HistoryTag reads its history from its live TagPath.
        Dim HistoryTags As String() = Pens.Select(Function(p) If(String.IsNullOrWhiteSpace(p.HistoryTag), p.TagPath, p.HistoryTag)).ToArray()
        Dim Processing As String() = Pens.Select(Function(p) p.HistoryStatProcessing.ToString.ToUpperInvariant()).ToArray()
        ' Any answer that is not an Object array becomes Nothing, which ToTrendValues reports as
        ' no answer.
        Return TryCast(OASWebComm.GetWebTrendData(m_UserName, m_EncryptedPassword, RequestType, m_ChartInstanceGUID,
                                                  ChartRates.SampleRate, ChartRates.TimeFrame, Tags, HistoryTags, StartTime, EndTime,
                                                  True, Processing, False, False, False), Object())
    End Function

    ''' <summary>The answer of GetWebTrendData: 0 count, 1 and 2 first and last time (ms since 1970), 4 values, 5 status, 6 times.</summary>
    Private Shared Function ToTrendValues(ByVal Result As Object()) As ClassTrendValues
        Dim Values As New ClassTrendValues
        ' Index 3 is never read.
        If Result Is Nothing OrElse Result.Length < 7 Then
            Values.ResultMsg = "No answer from the trend data."
            Return Values
        End If
        Values.ResultMsg = If(Result(5) Is Nothing, "", CStr(Result(5)))
        If Result(0) IsNot Nothing Then Values.MaxCount = CInt(Result(0))
        If Result(1) IsNot Nothing Then Values.FirstTime = CDbl(Result(1))
        If Result(2) IsNot Nothing Then Values.LastTime = CDbl(Result(2))
        If TypeOf Result(4) Is List(Of List(Of String)) Then Values.Data = CType(Result(4), List(Of List(Of String)))
        If TypeOf Result(6) Is List(Of List(Of Double)) Then Values.DateTimes = CType(Result(6), List(Of List(Of Double)))
        Return Values
    End Function

    Private Sub Tick(ByVal state As Object)
        If m_InTick Then Exit Sub
        m_InTick = True
        Try
            Dim Pens As Pen()
            Dim DoRefresh, InHistory, SendHistoryRequest, Live As Boolean
            Dim StartTime, EndTime As Date
            SyncLock m_Lock
                ' The state is copied here so that the network calls below run without holding the
                ' lock.
                Pens = m_Pens
                Live = m_Runtime
                InHistory = m_HistoryPending
                DoRefresh = Live AndAlso m_NeedsRefresh
                ' The flag is cleared before fetching, so a change made during the fetch sets it
                ' again for the next tick.
                If DoRefresh Then m_NeedsRefresh = False
                SendHistoryRequest = InHistory AndAlso Not m_HistoryRequested
                If SendHistoryRequest Then m_HistoryRequested = True
                StartTime = m_HistoryStart
                EndTime = m_HistoryEnd
            End SyncLock
            If Pens.Length = 0 OrElse Not (Live OrElse InHistory) Then Exit Try

            ' The answers to these two calls are discarded, and only the fetch below is reported.
            If DoRefresh Then Fetch("RefreshAllData", Pens, Date.MinValue, Date.MinValue)
            If SendHistoryRequest Then Fetch("HistoryRequest", Pens, StartTime, EndTime)

            Dim Values As ClassTrendValues = ToTrendValues(Fetch(If(InHistory, "HistoryData", "NewData"), Pens, StartTime, EndTime))
            If InHistory Then
                ' While history is not ready, the trend keeps polling without raising an event.
                If Values.ResultMsg = HistoryNotReady Then Exit Try
                SyncLock m_Lock
                    m_HistoryPending = False
                    Schedule()
                End SyncLock
            End If
            ' The event is raised on the timer's thread-pool thread.
            RaiseEvent TrendDataEvent(Values, m_Id)
        Catch ex As Exception
            ' The exception is logged and not rethrown, so the timer keeps firing.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ClassOASTrend: Tick: Exception: " & ex.Message)
        Finally
            m_InTick = False
        End Try
    End Sub

End Class
