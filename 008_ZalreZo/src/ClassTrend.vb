' Keeps a time-ordered history of values for each tag path and turns it into the arrays that trend
' chart instances transmit. Incoming ClassTagData items are queued by UpdateValue or UpdateValues.
' PrepareSendData first drains that queue through ProcessDataIn into parallel value and timestamp
' lists keyed by path, then builds each registered chart instance's SendArray. Paths must first be
' registered by AddTrendPoints or RefreshChart, and queued data is applied only once
' m_ReadyForData is True; chart instances are registered by RefreshChart under their GUID. The two
' history dictionaries, LongestActualTrendTimeFrame and the ready flag are written to and read
' back from serialization data, while chart instances and queued data are not.
Imports System.Runtime.Serialization

''' <summary>
''' Because the class implements ISerializable, formatters call GetObjectData to write it and the
''' (SerializationInfo, StreamingContext) constructor to read it back, instead of copying fields
''' directly.
''' </summary>
<Serializable()>
Public Class ClassTrend
    Implements ISerializable

    ''' <summary>
    ''' Keyed by full parameter path; each value is a List(Of Object) of stored values, where
    ''' Nothing marks a bad-quality point. Index i pairs with index i of the same key's list in
    ''' colTrendTime, so every add, remove or clear must be applied to both lists together.
    ''' </summary>
    Friend colTrendData As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Timestamps for colTrendData, stored as Object and converted back to DateTime when read.
    ''' ProcessDataIn keeps each list in strictly ascending time order, and the backward scans in
    ''' ProcessDataIn and PrepareSendData rely on the last element being the newest.
    ''' </summary>
    Friend colTrendTime As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps each chart instance GUID to its ClassChartDataPens. PrepareSendData locks this before
    ''' colTrendData and colTrendTime, and every method that holds both history locks takes
    ''' colTrendData first; keep that order when adding locking code.
    ''' </summary>
    Friend m_colChartInstanceGUIDs As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Producer-side buffer of ClassTagData, filled by UpdateValue and UpdateValues and emptied in
    ''' one batch by ProcessDataIn; it is locked on itself. Items stay queued, and keep
    ''' accumulating, while m_ReadyForData is False.
    ''' </summary>
    Private m_DataInQueue As New Queue
    ''' <summary>
    ''' Set by AddTrendPoints or restored from serialization data. Until it is True, ProcessDataIn
    ''' returns without touching the queue.
    ''' </summary>
    Friend m_ReadyForData As Boolean = False

    ''' <summary>
    ''' Header slots 0 to 10 at the front of every SendArray; tag names start at this index.
    ''' </summary>
    Private m_NumberOfHeaderRows As Integer = 11
    ''' <summary>
    ''' Per-pen slots after the header in a full build: the tag name plus two counters. The value
    ''' blocks therefore begin at header + pens × 3, e.g. index 17 for 2 pens.
    ''' </summary>
    Private m_NumberOfFieldsPerPoint As Integer = 3

    'Flag to indicate this object came from a Load()
    Private m_FromLoad As Boolean = False

    ''' <summary>
    ''' A fresh object gets all its collections from the field initializers and starts with
    ''' m_ReadyForData False.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' An unknown GUID is ignored. Removing an entry stops PrepareSendData from building arrays for
    ''' that instance; the tag histories in colTrendData are kept.
    ''' </summary>
    Friend Sub RemoveChartInstanceGUID(ByVal GUIDToRemove As String)
        'Remove the specified ChartInstanceGUID
        SyncLock m_colChartInstanceGUIDs
            If m_colChartInstanceGUIDs.ContainsKey(GUIDToRemove) Then
                m_colChartInstanceGUIDs.Remove(GUIDToRemove)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Drops every registered chart instance; the stored histories and the inbound queue are left
    ''' as they are.
    ''' </summary>
    Friend Sub RemoveAllChartInstances()
        SyncLock m_colChartInstanceGUIDs
            m_colChartInstanceGUIDs.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Registers or updates one chart instance. TimeFrame and UpdateRate are in milliseconds, since
    ''' both are divided by 1000 for seconds and UpdateRate is multiplied by 10,000 for ticks
    ''' elsewhere. When both are zero the instance runs in samples-only mode, sending stored points
    ''' as they are instead of a fixed time grid. A new instance gets a ClassChartDataPens and
    ''' releases any event waiting under its GUID; an existing one just has Refresh called with the
    ''' new settings.
    ''' </summary>
    Friend Sub RefreshChart(ByVal ChartInstanceGUID As String, ByVal TrendTags() As String, ByVal TimeFrame As Double, ByVal UpdateRate As Double, ByVal NewVersionForDataArray As Integer)
        'Refresh the existing trend Pens to the new display from a reload of the graphic
        Dim ChartDataPens As ClassChartDataPens
        Dim TrendTag As String
        Dim SamplesOnly As Boolean

        Try

            ' In this method LongestActualTrendTimeFrame only grows, and it is kept in seconds.
            ' ProcessDataIn uses it as the retention window when LongestAllowedTrendTimeFrame is
            ' below 0.1, e.g. TimeFrame 600000 ms raises it to 600 if it was lower.
            If LongestActualTrendTimeFrame < (TimeFrame / 1000) Then
                LongestActualTrendTimeFrame = (TimeFrame / 1000)
            End If
            ' An empty GUID still raises the bound above, but it registers neither paths nor an
            ' instance.
            If ChartInstanceGUID = "" Then
                'legacy trend chart requesting init - just check bounds
                Exit Sub
            End If

            'Add new trend points to collections if necessary

            SyncLock colTrendData
                SyncLock colTrendTime
                    ' Each new tag path gets an empty value list and an empty time list, and
                    ' existing paths keep their history. Duplicates in TrendTags are harmless
                    ' because of the ContainsKey check. Unlike AddTrendPoints, this does not set
                    ' m_ReadyForData.
                    For Each TrendTag In TrendTags
                        If colTrendData.ContainsKey(TrendTag) = False Then
                            'Trend does not exist yet
                            colTrendData.Add(TrendTag, New List(Of Object))
                            colTrendTime.Add(TrendTag, New List(Of Object))
                        End If
                    Next
                End SyncLock
            End SyncLock

            SamplesOnly = False
            ' Samples-only needs both values to be exactly zero; a zero time frame with a non-zero
            ' update rate stays in timed mode.
            If TimeFrame = 0 And UpdateRate = 0 Then
                SamplesOnly = True
            End If

            ' The lookup-or-create and the Refresh call all run under this lock, so
            ' PrepareSendData, which holds the same lock while building, cannot run in between.
            SyncLock m_colChartInstanceGUIDs
                If m_colChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then
                    ChartDataPens = CType(m_colChartInstanceGUIDs(ChartInstanceGUID), ClassChartDataPens)
                Else
                    'Add the new Pen to the collection
                    ChartDataPens = New ClassChartDataPens(TrendTags, NewVersionForDataArray, TimeFrame, UpdateRate, SamplesOnly)

                    ' The inner SyncLock on m_colChartInstanceGUIDs re-enters a lock this thread
                    ' already holds; Monitor locks are re-entrant, so it does not block.
                    If ChartInstanceGUID <> "" Then
                        'SyncLock this object to protect the collection
                        SyncLock m_colChartInstanceGUIDs
                            'Add the new object to the collection object
                            m_colChartInstanceGUIDs.Add(ChartInstanceGUID, ChartDataPens)
                        End SyncLock

                        ' Another thread may be waiting on a ManualResetEventSlim stored under
                        ' this GUID in OASNetwork.m_ChartInstanceMREs, and setting it releases
                        ' that wait once the instance is registered. If there is no entry,
                        ' TryGetValue leaves MRE as Nothing and nothing is signalled.
                        Dim MRE As System.Threading.ManualResetEventSlim = Nothing
                        SyncLock OASNetwork.m_ChartInstanceMREs
                            OASNetwork.m_ChartInstanceMREs.TryGetValue(ChartInstanceGUID, MRE)
                        End SyncLock
                        If MRE IsNot Nothing Then
                            MRE.Set()
                        End If

                    End If
                End If

                If ChartDataPens IsNot Nothing Then
                    ' Refresh also runs for a newly created instance, with the same tags and rates
                    ' just passed to its constructor.
                    ChartDataPens.Refresh(TrendTags, TimeFrame, UpdateRate, SamplesOnly)
                End If
            End SyncLock

        Catch Ex As Exception
            ' Errors are only logged and the caller gets no signal. Any paths or instances added
            ' before the failure remain.
            If m_LogErrors Then LogError("ClassTrend: RefreshChart: Main Exception: " & Ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Registers the paths under which incoming data may be stored; ProcessDataIn drops points
    ''' whose path is not registered. It also sets m_ReadyForData, which lets ProcessDataIn start
    ''' applying the queue, even when FullParameterPaths is empty.
    ''' </summary>
    Friend Sub AddTrendPoints(ByVal FullParameterPaths() As String)

        'Add the trend points to the object
        Try

            SyncLock colTrendData
                SyncLock colTrendTime
                    ' Takes colTrendData and then colTrendTime, the same order used everywhere
                    ' both locks are held.
                    For Each ParmPath In FullParameterPaths
                        If colTrendData.ContainsKey(ParmPath) = False Then
                            'Trend does not exist yet
                            colTrendData.Add(ParmPath, New List(Of Object))
                            colTrendTime.Add(ParmPath, New List(Of Object))
                        End If
                    Next
                End SyncLock
            End SyncLock

            'Data server should now receive OASValueUpdate RCIs and fill the collections with data
            m_ReadyForData = True

        Catch Ex As Exception
            ' A Nothing array makes the For Each throw, which lands here before m_ReadyForData is
            ' set, so the flag keeps its previous value.
            If m_LogErrors Then LogError("ClassTrend: AddTrendPoints: Main Exception: " & Ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Only enqueues; storing happens later in ProcessDataIn, so callers never wait on the history
    ''' locks. A Nothing item is accepted here and skipped when the queue is processed.
    ''' </summary>
    Friend Sub UpdateValue(ByVal TrendData As ClassTagData)
        'Add to the end of the DataIn queue
        SyncLock m_DataInQueue
            m_DataInQueue.Enqueue(TrendData)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The whole batch is enqueued under one lock, so its points stay contiguous and in order
    ''' relative to other producers. There is no Try here, so a Nothing array throws to the caller.
    ''' </summary>
    Friend Sub UpdateValues(ByVal TrendData() As ClassTagData)
        'Add to the end of the DataIn queue
        SyncLock m_DataInQueue
            Dim TrendPoint As ClassTagData
            For Each TrendPoint In TrendData
                m_DataInQueue.Enqueue(TrendPoint)
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies queued points to the histories. Each point is placed by timestamp: a point newer
    ''' than the last stored one is appended, an equal timestamp overwrites, and any stored points
    ''' newer than the incoming one are discarded. After an append, data older than the retention
    ''' window may be trimmed from the front. PrepareSendData calls this before every build.
    ''' </summary>
    Friend Sub ProcessDataIn()

        If m_ReadyForData Then
            ' Stage marker included in the error log so a failure can be located; it has no effect
            ' on processing.
            Dim localErrorIndex As Integer = 0

            Try
                localErrorIndex = 1
                Dim TagsInQueue(), TrendPoint As ClassTagData
                ' Copying and clearing in one locked step keeps producers blocked only for the
                ' copy. Points that arrive after this wait for the next call.
                SyncLock m_DataInQueue
                    If m_DataInQueue.Count > 0 Then
                        ReDim TagsInQueue(m_DataInQueue.Count - 1)
                        m_DataInQueue.CopyTo(TagsInQueue, 0)
                        m_DataInQueue.Clear()
                    Else
                        ' Exit Sub from inside SyncLock and Try still releases the lock.
                        Exit Sub
                    End If
                End SyncLock

                Dim TagsInQueueCount As Integer

                TagsInQueueCount = TagsInQueue.GetLength(0)

                localErrorIndex = 2
                ' Both history locks are held for the whole batch, so a build in PrepareSendData
                ' on another thread waits until the batch is stored.
                SyncLock colTrendData
                    SyncLock colTrendTime
                        localErrorIndex = 3
                        For Each TrendPoint In TagsInQueue
                            localErrorIndex = 4
                            ' Nothing entries, empty paths and paths that were never registered
                            ' are dropped silently.
                            If Not TrendPoint Is Nothing Then
                                If TrendPoint.ParameterPath <> "" Then
                                    If colTrendData.ContainsKey(TrendPoint.ParameterPath) Then
                                        localErrorIndex = 5
                                        Dim TrendDataList As List(Of Object) = colTrendData(TrendPoint.ParameterPath)
                                        Dim TrendTimeList As List(Of Object) = colTrendTime(TrendPoint.ParameterPath)

                                        localErrorIndex = 6
                                        ' With an empty list the point becomes the only entry,
                                        ' whatever its timestamp. Bad quality stores Nothing,
                                        ' which PrepareSendData later sends as Double.MinValue.
                                        If TrendDataList.Count < 1 Then
                                            'This is the first point being added to the collection
                                            localErrorIndex = 7
                                            If TrendPoint.Quality Then
                                                'Good Quality, Add the Value
                                                TrendDataList.Add(TrendPoint.Value)
                                            Else
                                                'Bad Quality, Add Nothing
                                                TrendDataList.Add(Nothing)
                                            End If
                                            TrendTimeList.Add(TrendPoint.TimeStamp)
                                        Else
                                            'Loop backwards through trend point arrays to find the correct place to add or replace a trend point
                                            localErrorIndex = 8
                                            Dim ReplacedOrInsertedError As Boolean = False
                                            Dim ListIndex As Integer
                                            ' The scan runs from the newest stored point
                                            ' backwards, so a point newer than everything stored
                                            ' is placed on the first step. Each stored Object
                                            ' timestamp is converted to DateTime for the
                                            ' comparisons.
                                            For ListIndex = TrendDataList.Count - 1 To 0 Step -1
                                                localErrorIndex = 9
                                                Dim ThisTime As DateTime = TrendTimeList(ListIndex)
                                                localErrorIndex = 10
                                                ' Newer than the point at ListIndex: every entry
                                                ' after ListIndex is newer than the incoming point
                                                ' and is removed before the append. E.g. stored
                                                ' times 10, 20, 30 with a new point at 25: index 2
                                                ' (30) fails both tests, index 1 (20) matches,
                                                ' RemoveRange(2, 1) drops 30, and 25 is appended,
                                                ' giving 10, 20, 25.
                                                If TrendPoint.TimeStamp > ThisTime Then
                                                    'New trend point is later than the first thing in the collection - add it to the lists at ListIndex
                                                    localErrorIndex = 11
                                                    If ListIndex = TrendDataList.Count - 1 Then
                                                        'Adding to the end of the list - no data to remove yet.
                                                        localErrorIndex = 12
                                                    Else
                                                        'Insert in the middle of the list
                                                        localErrorIndex = 13
                                                        ' (Count - 1) - ListIndex is exactly the number of
                                                        ' entries after ListIndex. Both lists have the same
                                                        ' length, so the same range is removed from each.
                                                        TrendDataList.RemoveRange(ListIndex + 1, (TrendDataList.Count - 1) - ListIndex)
                                                        TrendTimeList.RemoveRange(ListIndex + 1, (TrendTimeList.Count - 1) - ListIndex)
                                                    End If
                                                    If TrendPoint.Quality Then
                                                        'Good Quality, Add the Value
                                                        TrendDataList.Add(TrendPoint.Value)
                                                    Else
                                                        'Bad Quality, Add Nothing
                                                        TrendDataList.Add(Nothing)
                                                    End If
                                                    TrendTimeList.Add(TrendPoint.TimeStamp)
                                                    ' True means the point has been stored, and the
                                                    ' older-than-everything fallback below is skipped.
                                                    ReplacedOrInsertedError = True
                                                    Exit For
                                                End If
                                                localErrorIndex = 14
                                                ' Equal timestamp: the value is replaced in place,
                                                ' the stored timestamp is kept, and any newer
                                                ' entries are discarded. E.g. times 10, 20, 30 with
                                                ' a new point at 20 leave 10 and 20, with 20
                                                ' carrying the new value.
                                                If TrendPoint.TimeStamp = ThisTime Then
                                                    'Timestamps equal - overwrite this point and remove all following data if there
                                                    localErrorIndex = 15
                                                    If TrendPoint.Quality Then
                                                        'Good Quality, Add the Value
                                                        TrendDataList(ListIndex) = TrendPoint.Value
                                                    Else
                                                        'Bad Quality, Add Nothing
                                                        TrendDataList(ListIndex) = Nothing
                                                    End If
                                                    If ListIndex < TrendDataList.Count - 1 Then
                                                        TrendDataList.RemoveRange(ListIndex + 1, (TrendDataList.Count - 1) - ListIndex)
                                                        TrendTimeList.RemoveRange(ListIndex + 1, (TrendTimeList.Count - 1) - ListIndex)
                                                    End If
                                                    ReplacedOrInsertedError = True
                                                    Exit For
                                                End If
                                            Next
                                            localErrorIndex = 16
                                            ' Reached only when the point is older than every
                                            ' stored point. The history restarts from this single
                                            ' point, so one very late arrival empties the list.
                                            If Not ReplacedOrInsertedError Then
                                                localErrorIndex = 17
                                                'Trend Point Timestamp is earlier than everything in the collection - clear and add the new value
                                                TrendDataList.Clear()
                                                TrendTimeList.Clear()
                                                If TrendPoint.Quality Then
                                                    'Good Quality, Add the Value
                                                    TrendDataList.Add(TrendPoint.Value)
                                                Else
                                                    'Bad Quality, Add Nothing
                                                    TrendDataList.Add(Nothing)
                                                End If
                                                TrendTimeList.Add(TrendPoint.TimeStamp)
                                                ReplacedOrInsertedError = True
                                            End If
                                            'Trim data older than the longest trend time frame

                                            localErrorIndex = 18
                                            ' Trimming tests only every deltaInt-th entry, about
                                            ' 20 checks per list, instead of every timestamp.
                                            ' deltaInt is Count / 20 converted to Integer, which
                                            ' rounds to the nearest whole number: 21 gives 1 and
                                            ' 100 gives 5.
                                            If TrendDataList.Count > 20 Then
                                                Dim deltaInt As Integer = TrendDataList.Count / 20
                                                Dim initialIndex As Integer = 0

                                                If deltaInt > 0 Then
                                                    localErrorIndex = 19
                                                    ' The newest stored time; the retention window is
                                                    ' measured back from it, not from the clock.
                                                    Dim ActualTrendTimeFrame As DateTime = TrendTimeList(CInt(TrendDataList.Count - 1))

                                                    localErrorIndex = 20
                                                    Dim ActualLongestTime As Double

                                                    ' A configured LongestAllowedTrendTimeFrame of 0.1
                                                    ' or more takes precedence over the longest time
                                                    ' frame any chart has requested. Both are in
                                                    ' seconds, as the AddSeconds below requires.
                                                    If LongestAllowedTrendTimeFrame < 0.1 Then
                                                        ActualLongestTime = LongestActualTrendTimeFrame
                                                    Else
                                                        ActualLongestTime = LongestAllowedTrendTimeFrame
                                                    End If
                                                    If TrendStepped Then
                                                        ' The += adds the time frame once more plus one
                                                        ' step. E.g. 60 s with TrendNumberOfSteps 10 becomes
                                                        ' 60 + 60 + 6 = 126 s.
                                                        ActualLongestTime += ActualLongestTime + (ActualLongestTime / TrendNumberOfSteps)
                                                    End If

                                                    localErrorIndex = 21
                                                    Dim ActualLongestDate As DateTime = ActualTrendTimeFrame.AddSeconds(-ActualLongestTime)

                                                    ' Walks indices deltaInt, 2·deltaInt and so on,
                                                    ' remembering the last sampled index still older
                                                    ' than the cutoff, and entries before it are
                                                    ' removed. E.g. 100 points one second apart (0 to 99
                                                    ' s) with a 60 s window: deltaInt is 5, the cutoff
                                                    ' is 39 s, indices 5 to 35 are older, index 40 stops
                                                    ' the walk, and 35 entries go, leaving 35 to 99 s.
                                                    ' The entry at initialIndex, older than the cutoff,
                                                    ' is kept, which leaves a value before the window
                                                    ' start for PrepareSendData to hold forward.
                                                    For index As Integer = deltaInt To TrendDataList.Count - 1 Step deltaInt
                                                        ActualTrendTimeFrame = TrendTimeList(index)
                                                        If ActualTrendTimeFrame >= ActualLongestDate Then
                                                            Exit For
                                                        Else
                                                            initialIndex = index
                                                        End If
                                                    Next

                                                    ' ListIndex is the position where the placement loop
                                                    ' stopped. After an append the list ends at
                                                    ' ListIndex + 1, so the test passes; after an
                                                    ' equal-timestamp overwrite ListIndex is the last
                                                    ' index, so no trim happens.
                                                    If initialIndex > 0 AndAlso ListIndex < TrendDataList.Count - 1 Then
                                                        TrendDataList.RemoveRange(0, initialIndex)
                                                        TrendTimeList.RemoveRange(0, initialIndex)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End SyncLock
                End SyncLock

            Catch Ex As Exception
                ' An exception abandons the rest of the batch, and points already taken off the
                ' queue are not put back.
                If m_LogErrors Then LogError("ClassTrend: ProcessDataIn: Main Exception: localErrorIndex: " & localErrorIndex.ToString & " Exception: " & Ex.Message)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' For every registered chart instance, builds the SendArray to be transmitted and sets
    ''' SendReady when there is something to send. The first build for an instance (MatchingIndex 0)
    ''' is a full array: header, per-pen tag and counters, then one block per pen covering the whole
    ''' time frame. Later builds carry only what is new since the last one: whole update intervals
    ''' since LastDateTimeSent in timed mode, or samples newer than each pen's LastSampleTimesSent
    ''' in samples-only mode.
    ''' </summary>
    Friend Sub PrepareSendData()
        Dim ChartDataPens As ClassChartDataPens
        Dim PenIndex As Integer
        Dim TrendDataList, TrendTimeList As List(Of Object)

        Dim IndexCheck As Integer
        Dim ListIndex As Integer
        Dim NewestDate As DateTime
        Dim ThisTime As DateTime
        Dim LastDateTimeSent As DateTime
        Dim NumberOfValues As Integer
        Dim LongestDate As DateTime
        Dim localErrorIndex As Integer = 0

        Try
            localErrorIndex = 1

            ' Draining the inbound queue first makes the arrays reflect everything received up to
            ' this call.
            ProcessDataIn()

            Dim ThisConnectionTime As DateTime

            localErrorIndex = 2

            ' The current time, in the same kind (UTC or local) as the stored timestamps. It
            ' becomes the window end when data is stale or missing.
            If TimeStampIsUTC Then
                ThisConnectionTime = DateTime.UtcNow
            Else
                ThisConnectionTime = DateTime.Now
            End If

            localErrorIndex = 3

            ' The order is GUIDs, then data, then time, and all three are held while every
            ' instance is built, so RefreshChart and ProcessDataIn on other threads wait.
            ' UpdateValue and UpdateValues need only the queue lock and are not held up.
            SyncLock m_colChartInstanceGUIDs
            SyncLock colTrendData
            SyncLock colTrendTime

                For Each ChartDataPenPair As KeyValuePair(Of String, Object) In m_colChartInstanceGUIDs
                    ChartDataPens = ChartDataPenPair.Value
                    If Not ChartDataPens Is Nothing Then
                        'Process each Trend Pen for this Trend Control GUID
                        localErrorIndex = 4

                        ' Cleared first, so it is True only when this pass finishes a new array
                        ' for the instance.
                        ChartDataPens.SendReady = False

                        'Determine the newest data time
                        Dim GlobalSmallestTime As DateTime
                        Dim GlobalNewestTime As DateTime
                        Dim HaveNewestTime As Boolean = False

                        ' Despite its name, GlobalSmallestTime ends up as the latest of the pens'
                        ' newest timestamps, i.e. the maximum across pens. HaveNewestTime records
                        ' whether any pen had data at all.
                        If Not ChartDataPens.SamplesOnly Then
                            GlobalSmallestTime = DateTime.Now.AddYears(-100)

                            For PenIndex = 0 To ChartDataPens.NumberOfPens - 1
                                If ChartDataPens.Tags(PenIndex) <> "" Then
                                    If colTrendData.ContainsKey(ChartDataPens.Tags(PenIndex)) Then
                                        TrendDataList = colTrendData(ChartDataPens.Tags(PenIndex))
                                        TrendTimeList = colTrendTime(ChartDataPens.Tags(PenIndex))
                                        If TrendDataList.Count > 0 Then
                                            ' The last element is the newest because the time
                                            ' lists are kept in ascending order.
                                            ThisTime = TrendTimeList(TrendDataList.Count - 1)

                                            If Not HaveNewestTime Then
                                                HaveNewestTime = True
                                                GlobalSmallestTime = ThisTime
                                            ElseIf GlobalSmallestTime < ThisTime Then
                                                GlobalSmallestTime = ThisTime
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        End If

                        ' The step used is the larger of UpdateRate and one step of the time
                        ' frame, e.g. TimeFrame 60000 ms with TrendNumberOfSteps 10 gives 6000 ms,
                        ' which beats an UpdateRate of 1000.
                        If TrendStepped Then
                            'This should push out the start/end date to be equal to/before a multiple of the timeframe
                            Dim TimeFrameToUse As Double = ChartDataPens.UpdateRate
                            If (ChartDataPens.TimeFrame / TrendNumberOfSteps) > ChartDataPens.UpdateRate Then
                                TimeFrameToUse = (ChartDataPens.TimeFrame / TrendNumberOfSteps)
                            End If
                            GlobalSmallestTime = GetBaseDate(GlobalSmallestTime, TimeFrameToUse)
                        End If

                        localErrorIndex = 5
                        If Not ChartDataPens.SamplesOnly Then
                            localErrorIndex = 6
                            'Use a tolerance of one update period, but no less than 2 seconds, to determine that there is a data gap
                            Dim Tolerance As Double

                            ' UpdateRate is in milliseconds and one millisecond is 10,000 ticks,
                            ' so 20,000,000 ticks is the 2 s floor. E.g. UpdateRate 5000 gives
                            ' 50,000,000 ticks (5 s), while UpdateRate 500 falls to the 2 s floor.
                            If (ChartDataPens.UpdateRate / 1000) > 2 Then
                                Tolerance = ChartDataPens.UpdateRate * 10000
                            Else
                                Tolerance = 20000000
                            End If

                            localErrorIndex = 7
                            ' With stepping, the clock end is passed through GetBaseDate with the
                            ' same step as above before the comparison.
                            Dim NewestAllowedTime As DateTime = ThisConnectionTime
                            If TrendStepped Then
                                'This should push out the start/end date to be equal to/before a multiple of the timeframe
                                Dim TimeFrameToUse As Double = ChartDataPens.UpdateRate
                                If (ChartDataPens.TimeFrame / TrendNumberOfSteps) > ChartDataPens.UpdateRate Then
                                    TimeFrameToUse = (ChartDataPens.TimeFrame / TrendNumberOfSteps)
                                End If
                                NewestAllowedTime = GetBaseDate(NewestAllowedTime, TimeFrameToUse)
                            End If

                            ' If the newest data is older than now by more than the tolerance, or
                            ' no pen has data, the window ends at now so the chart keeps
                            ' advancing; otherwise it ends at the newest data. E.g. newest
                            ' 10:00:00, now 10:00:03, tolerance 2 s: 10:00:02 is earlier than now,
                            ' so the end becomes 10:00:03.
                            If GlobalSmallestTime.AddTicks(Tolerance) < NewestAllowedTime Then
                                localErrorIndex = 8
                                GlobalSmallestTime = NewestAllowedTime
                            Else
                                localErrorIndex = 9
                                If Not HaveNewestTime Then
                                    localErrorIndex = 10
                                    GlobalSmallestTime = NewestAllowedTime
                                End If
                            End If
                        End If

                        localErrorIndex = 11
                        ' Samples-only windows always end at the current clock and are not aligned
                        ' to any grid.
                        If ChartDataPens.SamplesOnly Then
                            localErrorIndex = 12
                            If TimeStampIsUTC Then
                                GlobalNewestTime = DateTime.UtcNow
                                LastDateTimeSent = DateTime.UtcNow
                            Else
                                GlobalNewestTime = DateTime.Now
                                LastDateTimeSent = DateTime.Now
                            End If

                        Else
                            localErrorIndex = 13
                            ' For a full build the end is aligned with GetBaseDate at the update
                            ' rate, unless the stepping branch above already aligned it.
                            If ChartDataPens.MatchingIndex = 0 Then
                                localErrorIndex = 14
                                If Not TrendStepped Then
                                    GlobalSmallestTime = GetBaseDate(GlobalSmallestTime, ChartDataPens.UpdateRate)
                                End If
                            Else
                                localErrorIndex = 15
                                'Send the matching array data
                                LastDateTimeSent = ChartDataPens.LastDateTimeSent
                                localErrorIndex = 16
                                ' Integer division of ticks counts complete intervals. E.g.
                                ' previous end 10:00:00, candidate end 10:00:03.7, UpdateRate 1000
                                ' ms: 37,000,000 \ 10,000,000 = 3, so the end becomes 10:00:03 and
                                ' the remaining 0.7 s waits for the next call. The count is capped
                                ' at the instance's NumberOfValues. A candidate end before the
                                ' previous end gives a count of zero or less, which is clamped to
                                ' zero and leaves the end at the previous end.
                                NumberOfValues = CInt(GlobalSmallestTime.Subtract(LastDateTimeSent).Ticks \ CLng(ChartDataPens.UpdateRate * 10000))
                                If NumberOfValues > ChartDataPens.NumberOfValues Then
                                    NumberOfValues = ChartDataPens.NumberOfValues
                                End If
                                localErrorIndex = 17
                                If NumberOfValues > 0 Then
                                    localErrorIndex = 18
                                    GlobalSmallestTime = LastDateTimeSent.AddTicks(CLng(ChartDataPens.UpdateRate * 10000) * NumberOfValues)
                                Else
                                    If NumberOfValues < 0 Then
                                        NumberOfValues = 0
                                    End If
                                    localErrorIndex = 19
                                    GlobalSmallestTime = LastDateTimeSent
                                End If
                            End If
                            localErrorIndex = 20
                            GlobalNewestTime = GlobalSmallestTime
                            localErrorIndex = 21
                            If ChartDataPens.MatchingIndex = 0 Then
                                localErrorIndex = 22
                                ' For a full build, LastDateTimeSent becomes the first slot time
                                ' and LongestDate one interval before it. E.g. NumberOfValues 60,
                                ' UpdateRate 1000, end 10:01:00: the first slot is 10:00:01 and
                                ' LongestDate is 10:00:00.
                                LastDateTimeSent = GlobalNewestTime.AddTicks(CLng(-(ChartDataPens.UpdateRate * 10000)) * (ChartDataPens.NumberOfValues - 1))
                                localErrorIndex = 23
                                LongestDate = LastDateTimeSent.AddTicks(CLng(-(ChartDataPens.UpdateRate * 10000)))
                            Else
                                localErrorIndex = 24
                                ' For an incremental build, LongestDate is the previous end, the
                                ' last time already sent.
                                LongestDate = LastDateTimeSent
                            End If
                            localErrorIndex = 25
                        End If

                        localErrorIndex = 26
                        If ChartDataPens.MatchingIndex = 0 Then
                            'Send the init array for display resync and update data at the same time
                            localErrorIndex = 27
                            ' Set before building, so the next call takes the incremental path; in
                            ' samples-only mode it is then incremented on every later build.
                            ChartDataPens.MatchingIndex = 1

                            ' The array is only ever enlarged here, and ReDim without Preserve
                            ' clears it. E.g. 2 pens and 60 values need 11 + 2·3 + 62·2 = 141
                            ' slots.
                            If ChartDataPens.SendArray.GetLength(0) < (m_NumberOfHeaderRows + ChartDataPens.NumberOfPens * m_NumberOfFieldsPerPoint + (ChartDataPens.NumberOfValues + 2) * ChartDataPens.NumberOfPens) Then
                                ReDim ChartDataPens.SendArray(m_NumberOfHeaderRows + ChartDataPens.NumberOfPens * m_NumberOfFieldsPerPoint + (ChartDataPens.NumberOfValues + 2) * ChartDataPens.NumberOfPens - 1)
                            End If

                            ' Header layout: slot 0 is the constant 2, 1 MatchingIndex, 2 the kind
                            ' (6 for a samples-only full build, 0 for a timed full build;
                            ' incremental builds use 7 and 1), 3 the value count, 4 the pen count,
                            ' 5 values per pen or 0, 6 the first time, 7 the last time, 8 the
                            ' update rate in seconds, 9 the time frame in seconds, and 10 the
                            ' licence code.
                            ChartDataPens.SendArray(0) = 2
                            ChartDataPens.SendArray(1) = ChartDataPens.MatchingIndex
                            If ChartDataPens.SamplesOnly Then
                                ChartDataPens.SendArray(2) = 6
                            Else
                                ChartDataPens.SendArray(2) = 0
                            End If
                            ChartDataPens.SendArray(3) = ChartDataPens.NumberOfValues + 1
                            ChartDataPens.SendArray(4) = ChartDataPens.NumberOfPens
                            If ChartDataPens.SamplesOnly Then
                                ChartDataPens.SendArray(5) = 0
                            Else
                                ChartDataPens.SendArray(5) = ChartDataPens.NumberOfValues
                            End If
                            If ChartDataPens.SamplesOnly Then
                                ChartDataPens.SendArray(8) = 0.0000001#
                            Else
                                ChartDataPens.SendArray(8) = (ChartDataPens.UpdateRate / 1000)
                            End If
                            localErrorIndex = 28
                            ChartDataPens.SendArray(9) = (ChartDataPens.TimeFrame / 1000)
                            ' Slot 10 from the licence flags: 4 when the licence has not been
                            ' scanned, or when both TrendNET_License and WebTrend_License are set
                            ' with FullyLicensed. It is 1 or 3 for only TrendNET_License or only
                            ' WebTrend_License with FullyLicensed, 2 for any of those without
                            ' FullyLicensed, and 0 when neither flag is set.
                            If LicenseScanned Then
                                If TrendNET_License And WebTrend_License Then
                                    If FullyLicensed Then
                                        ChartDataPens.SendArray(10) = 4
                                    Else
                                        ChartDataPens.SendArray(10) = 2
                                    End If
                                ElseIf TrendNET_License Then
                                    If FullyLicensed Then
                                        ChartDataPens.SendArray(10) = 1
                                    Else
                                        ChartDataPens.SendArray(10) = 2
                                    End If
                                ElseIf WebTrend_License Then
                                    If FullyLicensed Then
                                        ChartDataPens.SendArray(10) = 3
                                    Else
                                        ChartDataPens.SendArray(10) = 2
                                    End If
                                Else
                                    ChartDataPens.SendArray(10) = 0
                                End If
                            Else
                                ChartDataPens.SendArray(10) = 4
                            End If

                            localErrorIndex = 29
                            ' Per pen: the tag name goes at header + pen, the two samples-only
                            ' counters at header + pens + pen and header + 2·pens + pen, and the
                            ' value block at header + 3·pens + (NumberOfValues + 2)·pen.
                            For PenIndex = 0 To ChartDataPens.NumberOfPens - 1
                                ChartDataPens.SendArray(m_NumberOfHeaderRows + PenIndex) = ChartDataPens.Tags(PenIndex)
                                Dim SendTags As Boolean = False
                                If ChartDataPens.Tags(PenIndex) <> "" Then
                                    ' Timed pens are filled only when at least one pen of this
                                    ' instance has data; otherwise every pen gets the
                                    ' Double.MinValue block in the Else branch.
                                    If (ChartDataPens.SamplesOnly Or HaveNewestTime) And colTrendData.ContainsKey(ChartDataPens.Tags(PenIndex)) Then
                                        'we have a valid data set and can put the array together
                                        SendTags = True
                                    End If
                                End If
                                If SendTags Then

                                    TrendDataList = colTrendData(ChartDataPens.Tags(PenIndex))
                                    TrendTimeList = colTrendTime(ChartDataPens.Tags(PenIndex))

                                    If ChartDataPens.SamplesOnly Then
                                        ChartDataPens.SendArray(m_NumberOfHeaderRows + PenIndex + ChartDataPens.NumberOfPens) = 0
                                        ' The count slot is capped at 3600 samples.
                                        If TrendDataList.Count > 3600 Then
                                            ChartDataPens.SendArray(m_NumberOfHeaderRows + PenIndex + ChartDataPens.NumberOfPens * 2) = 3600
                                        Else
                                            ChartDataPens.SendArray(m_NumberOfHeaderRows + PenIndex + ChartDataPens.NumberOfPens * 2) = TrendDataList.Count
                                        End If
                                    End If

                                    ' The array has NumberOfValues + 3 elements, but only the
                                    ' first NumberOfValues + 2 are copied into SendArray.
                                    Dim tmpValueArray(ChartDataPens.NumberOfValues + 2) As Object

                                    Dim NewestArrayIndex As Integer = 0
                                    If ChartDataPens.SamplesOnly Then
                                        localErrorIndex = 30

                                        ' A full samples-only build sends at most the newest
                                        ' NumberOfValues stored samples, oldest first, with
                                        ' Nothing sent as Double.MinValue. The newest one's time
                                        ' goes into LastSampleTimesSent, so the next build sends
                                        ' only later samples; an empty list leaves it unchanged.
                                        ' Unused slots are padded with Double.MinValue.
                                        If TrendDataList.Count > ChartDataPens.NumberOfValues Then
                                            NewestArrayIndex = TrendDataList.Count - ChartDataPens.NumberOfValues
                                        End If

                                        Dim PenArrayIndex As Integer = 0

                                        For ListIndex = NewestArrayIndex To TrendDataList.Count - 1
                                            ThisTime = TrendTimeList(ListIndex)
                                            If TrendDataList(ListIndex) Is Nothing Then
                                                tmpValueArray(PenArrayIndex) = Double.MinValue
                                            Else
                                                tmpValueArray(PenArrayIndex) = TrendDataList(ListIndex)
                                            End If
                                            PenArrayIndex += 1

                                            If ListIndex = TrendDataList.Count - 1 Then
                                                ChartDataPens.LastSampleTimesSent(PenIndex) = ThisTime
                                            End If
                                        Next

                                        For ListIndex = PenArrayIndex To ChartDataPens.NumberOfValues + 1
                                            tmpValueArray(ListIndex) = Double.MinValue
                                        Next

                                    Else
                                        ' Fills a grid that starts at LongestDate with one slot
                                        ' per UpdateRate, where slot k holds the last stored value
                                        ' at or before LongestDate + k intervals. Slot
                                        ' NumberOfValues falls exactly on the window end.
                                        localErrorIndex = 31
                                        'Put the list of data points in a fixed array of doubles - interpolating missing points using the last known value
                                        Dim UpdateRateTicks As Long = CLng(ChartDataPens.UpdateRate * 10000)

                                        tmpValueArray(0) = Double.MinValue
                                        Dim NewestIndex As Integer = 0
                                        Dim HaveNewestIndex As Boolean = False
                                        Dim PenArrayIndex As Integer = 0
                                        Dim CurrentArrayDate As DateTime = LongestDate
                                        Dim NeedtoInterpolate As Boolean = False

                                        localErrorIndex = 32
                                        ' Finds the newest stored point strictly older than
                                        ' LongestDate; its value seeds slot 0.
                                        For ListIndex = TrendDataList.Count - 1 To 0 Step -1
                                            ThisTime = TrendTimeList(ListIndex)
                                            If LongestDate > ThisTime Then
                                                'ThisTime has fallen outside the shortest/longest time frame - Done.
                                                NewestDate = ThisTime
                                                HaveNewestIndex = True
                                                NewestIndex = ListIndex
                                                Exit For
                                            End If
                                        Next

                                        localErrorIndex = 33
                                        If TrendDataList.Count > 0 Then
                                            ' If every point is at or after LongestDate, the
                                            ' oldest point is used instead, and the loop below
                                            ' marks the slots before it as having no value.
                                            If HaveNewestIndex = False Then
                                                'No data has been found outside the shortest/longest time frame
                                                'Just apply the last known value from the first value in the trend data list
                                                ThisTime = TrendTimeList(0)
                                                NewestDate = ThisTime
                                                HaveNewestIndex = True
                                                NewestIndex = 0
                                            End If
                                        End If

                                        localErrorIndex = 34
                                        If HaveNewestIndex Then
                                            localErrorIndex = 35
                                            ' Slots whose time falls before the first usable point
                                            ' get Double.MinValue, and the fill stops at the end
                                            ' of the array if that gap is longer than the window.
                                            While CurrentArrayDate < NewestDate
                                                If PenArrayIndex > ChartDataPens.NumberOfValues + 2 Then
                                                    NeedtoInterpolate = False
                                                    Exit While
                                                End If
                                                tmpValueArray(PenArrayIndex) = Double.MinValue

                                                PenArrayIndex += 1
                                                CurrentArrayDate = CurrentArrayDate.AddTicks(UpdateRateTicks)
                                                NeedtoInterpolate = False
                                            End While
                                        End If

                                        localErrorIndex = 36
                                        ' Walks the points forward. NeedtoInterpolate True means
                                        ' the current slot already holds a point earlier than the
                                        ' slot's time, so the slot must be closed before moving
                                        ' on. Trace with LongestDate 0 s, a 1 s interval, and
                                        ' points A at -0.5 s, B at 1.5 s and C at 2 s: slot 0 gets
                                        ' A and stays open; B closes slot 0, copies A into slot 1,
                                        ' closes it, and writes B into slot 2, left open; C
                                        ' overwrites slot 2 and closes it; the tail then repeats
                                        ' C. Result: A, A, C, C and so on.
                                        For ListIndex = NewestIndex To TrendDataList.Count - 1
                                            If PenArrayIndex > ChartDataPens.NumberOfValues + 2 Then
                                                NeedtoInterpolate = False
                                                Exit For
                                            End If
                                            localErrorIndex = 37
                                            ThisTime = TrendTimeList(ListIndex)
                                            localErrorIndex = 38
                                            If ListIndex = NewestIndex Then
                                                localErrorIndex = 39
                                                'ListIndex is marginally newer than CurrentArrayDate
                                                If TrendDataList(ListIndex) Is Nothing Then
                                                    tmpValueArray(PenArrayIndex) = Double.MinValue
                                                Else
                                                    tmpValueArray(PenArrayIndex) = TrendDataList(ListIndex)
                                                End If
                                                If ThisTime >= CurrentArrayDate Then
                                                    'Data Point is later than the Current Array Time - increment the current array time and Pen Array Index
                                                    NeedtoInterpolate = False
                                                    PenArrayIndex += 1
                                                    CurrentArrayDate = CurrentArrayDate.AddTicks(UpdateRateTicks)
                                                Else
                                                    'record point, index not actually incremented yet
                                                    NeedtoInterpolate = True
                                                End If
                                            Else
                                                localErrorIndex = 40
                                                'ListIndex is newer than the step of CurrentArrayDate - we need to interpolate all values between
                                                While CurrentArrayDate < ThisTime
                                                    'Fill in from CurrentArrayDate to ThisTime in steps of UpdateRateTicks with the (PenArrayIndex - 1) value. If PenArrayIndex = 0, use tmpValueArray(0)
                                                    If PenArrayIndex = 0 Or NeedtoInterpolate Then
                                                        PenArrayIndex += 1
                                                        CurrentArrayDate = CurrentArrayDate.AddTicks(UpdateRateTicks)
                                                        NeedtoInterpolate = False
                                                    End If
                                                    ' The > test lets index NumberOfValues + 2, the
                                                    ' array's last element, be written before the fill
                                                    ' stops.
                                                    If PenArrayIndex > ChartDataPens.NumberOfValues + 2 Then
                                                        NeedtoInterpolate = False
                                                        Exit While
                                                    End If
                                                    tmpValueArray(PenArrayIndex) = tmpValueArray(PenArrayIndex - 1)
                                                    If ThisTime >= CurrentArrayDate Then
                                                        'Keep increasing currentArrayDate until it is later than the next trend point so we can move to the next trend point
                                                        PenArrayIndex += 1
                                                        CurrentArrayDate = CurrentArrayDate.AddTicks(UpdateRateTicks)
                                                        NeedtoInterpolate = False
                                                    Else
                                                        NeedtoInterpolate = True
                                                    End If
                                                End While

                                                localErrorIndex = 41
                                                If PenArrayIndex < ChartDataPens.NumberOfValues + 2 Then
                                                    'We are at the current ThisTime stop or past it. PenArrayIndex has not yet filled the last element of the array
                                                    If TrendDataList(ListIndex) Is Nothing Then
                                                        tmpValueArray(PenArrayIndex) = Double.MinValue
                                                    Else
                                                        tmpValueArray(PenArrayIndex) = TrendDataList(ListIndex)
                                                    End If
                                                    If ThisTime >= CurrentArrayDate Then
                                                        'ThisTime is after the current time step tmpValueArray(PenArrayIndex)
                                                        PenArrayIndex += 1
                                                        CurrentArrayDate = CurrentArrayDate.AddTicks(UpdateRateTicks)
                                                        NeedtoInterpolate = False
                                                    Else
                                                        'NeedtoInterpolate to record this point
                                                        NeedtoInterpolate = True
                                                    End If
                                                End If
                                            End If
                                        Next

                                        localErrorIndex = 42
                                        ' Closes an open slot, then repeats the last value up to
                                        ' slot NumberOfValues + 1, so the time after the newest
                                        ' point shows that point's value held. If the list was
                                        ' empty, slot 0's Double.MinValue is repeated and the
                                        ' whole block reads as having no data.
                                        If PenArrayIndex = 0 Or NeedtoInterpolate Then
                                            PenArrayIndex += 1
                                            CurrentArrayDate = CurrentArrayDate.AddTicks(UpdateRateTicks)
                                        End If
                                        localErrorIndex = 43
                                        While PenArrayIndex < ChartDataPens.NumberOfValues + 2
                                            tmpValueArray(PenArrayIndex) = tmpValueArray(PenArrayIndex - 1)
                                            PenArrayIndex += 1
                                            CurrentArrayDate = CurrentArrayDate.AddTicks(UpdateRateTicks)
                                        End While

                                        localErrorIndex = 44
                                    End If

                                    localErrorIndex = 45
                                    ' Copies NumberOfValues + 2 slots into this pen's block.
                                    Array.Copy(tmpValueArray, 0, ChartDataPens.SendArray, m_NumberOfHeaderRows + ChartDataPens.NumberOfPens * m_NumberOfFieldsPerPoint + (ChartDataPens.NumberOfValues + 2) * PenIndex, ChartDataPens.NumberOfValues + 2)
                                Else
                                    localErrorIndex = 46
                                    ' Pens with no tag, no registered path, or (in timed mode) no
                                    ' data in any pen get zeroed counters and a Double.MinValue
                                    ' block, which keeps the array layout fixed.
                                    If ChartDataPens.SamplesOnly Then
                                        ChartDataPens.SendArray(m_NumberOfHeaderRows + PenIndex + ChartDataPens.NumberOfPens) = 0
                                        ChartDataPens.SendArray(m_NumberOfHeaderRows + PenIndex + ChartDataPens.NumberOfPens * 2) = 0
                                    End If
                                    For ValueIndex As Integer = 0 To ChartDataPens.NumberOfValues + 1
                                        ChartDataPens.SendArray(m_NumberOfHeaderRows + ChartDataPens.NumberOfPens * m_NumberOfFieldsPerPoint + (ChartDataPens.NumberOfValues + 2) * PenIndex + ValueIndex) = Double.MinValue
                                    Next
                                End If
                            Next

                            localErrorIndex = 47
                            ' Slots 6 and 7 are written after the pen loop. The new end time
                            ' becomes the base for the next incremental build.
                            ChartDataPens.SendArray(6) = LastDateTimeSent
                            ChartDataPens.SendArray(7) = GlobalNewestTime

                            ChartDataPens.LastDateTimeSent = GlobalNewestTime
                            ChartDataPens.SendReady = True
                            localErrorIndex = 48
                        Else

                            localErrorIndex = 49
                            ' In samples-only mode these hold, per pen: FirstSampleIndex the
                            ' number of new samples, SamplesCount that pen's running offset among
                            ' all pens' samples, and LastSampleIndex the list index of its first
                            ' new sample.
                            Dim FirstSampleIndex() As Integer = Array.Empty(Of Integer)()
                            Dim SamplesCount() As Integer = Array.Empty(Of Integer)()
                            Dim LastSampleIndex() As Integer = Array.Empty(Of Integer)()
                            If ChartDataPens.SamplesOnly Then
                                localErrorIndex = 50

                                ReDim FirstSampleIndex(ChartDataPens.NumberOfPens - 1)
                                ReDim SamplesCount(ChartDataPens.NumberOfPens - 1)
                                ReDim LastSampleIndex(ChartDataPens.NumberOfPens - 1)

                                Dim TotalSamples As Integer = 0

                                For PenIndex = 0 To ChartDataPens.NumberOfPens - 1
                                    Dim SendTags As Boolean = False
                                    If ChartDataPens.Tags(PenIndex) <> "" Then
                                        If colTrendData.ContainsKey(ChartDataPens.Tags(PenIndex)) Then
                                            'we have a valid data set to add
                                            SendTags = True
                                        End If
                                    End If
                                    If SendTags Then
                                        TrendDataList = colTrendData(ChartDataPens.Tags(PenIndex))
                                        TrendTimeList = colTrendTime(ChartDataPens.Tags(PenIndex))
                                        ' An empty list gives a count of zero for the pen.
                                        If TrendDataList.Count < 1 Then
                                            'no data - done with this pen
                                            IndexCheck = 0
                                            LastSampleIndex(PenIndex) = 0
                                        Else
                                            Dim SamplesIndexCheck As Integer = 0

                                            ' Counts back from the newest sample until it finds
                                            ' one no newer than LastSampleTimesSent. E.g. times 1
                                            ' to 10 s with 7 s last sent: 10, 9 and 8 are counted,
                                            ' 7 stops the scan, giving a count of 3 starting at
                                            ' list index 7. The count is capped at the newest 3600
                                            ' samples, and reaching index 0 counts the whole list
                                            ' without comparing that entry's time.
                                            For ListIndex = TrendDataList.Count - 1 To 0 Step -1
                                                If TrendDataList.Count >= 3600 AndAlso (TrendDataList.Count - ListIndex) >= 3600 Then
                                                    IndexCheck = 3600
                                                    LastSampleIndex(PenIndex) = ListIndex
                                                    Exit For
                                                End If
                                                If ListIndex = 0 Then
                                                    IndexCheck = TrendDataList.Count
                                                    LastSampleIndex(PenIndex) = ListIndex
                                                    Exit For
                                                End If
                                                ThisTime = TrendTimeList(ListIndex)
                                                If ThisTime <= ChartDataPens.LastSampleTimesSent(PenIndex) Then
                                                    IndexCheck = SamplesIndexCheck
                                                    LastSampleIndex(PenIndex) = ListIndex + 1
                                                    Exit For
                                                End If
                                                SamplesIndexCheck += 1
                                            Next
                                        End If
                                        If IndexCheck < 0 Then
                                            IndexCheck = 0
                                        End If
                                        ' Offsets accumulate in pen order, e.g. counts 3 and 5
                                        ' give offsets 0 and 3 and a TotalSamples of 8.
                                        FirstSampleIndex(PenIndex) = IndexCheck
                                        SamplesCount(PenIndex) = TotalSamples
                                        TotalSamples += IndexCheck
                                    Else
                                        FirstSampleIndex(PenIndex) = 0
                                        SamplesCount(PenIndex) = 0
                                    End If
                                Next

                                ' The samples-only incremental array holds the header, three slots
                                ' per pen, then all pens' new samples back to back.
                                ReDim ChartDataPens.SendArray(m_NumberOfHeaderRows + (ChartDataPens.NumberOfPens * 3) + TotalSamples - 1)

                                NumberOfValues = TotalSamples

                                localErrorIndex = 51
                            Else
                                localErrorIndex = 52
                                'not initial array - create array based on matching index of pen with most recent array
                                If ChartDataPens.VersionForDataArray >= 2 Then
                                    ' Version 2 or later adds one tag-name slot per pen before the
                                    ' values; older versions put the values right after the
                                    ' header. E.g. 2 pens and 3 new values need 11 + 2 + 6 = 19
                                    ' slots, or 17 for the older layout.
                                    ReDim ChartDataPens.SendArray(m_NumberOfHeaderRows + ChartDataPens.NumberOfPens + (NumberOfValues * ChartDataPens.NumberOfPens) - 1)
                                Else
                                    ReDim ChartDataPens.SendArray(m_NumberOfHeaderRows + (NumberOfValues * ChartDataPens.NumberOfPens) - 1)
                                End If

                                'Need to adjust the start time to be the first value in this array, since the newest time is equal to the newest value in the array
                                localErrorIndex = 53
                                ' The first new slot time is the end minus (NumberOfValues − 1)
                                ' intervals, e.g. an end of 10:00:03 with 3 values gives 10:00:01,
                                ' one interval after a previous end of 10:00:00.
                                LastDateTimeSent = GlobalNewestTime.AddTicks(CLng(-(ChartDataPens.UpdateRate * 10000)) * (NumberOfValues - 1))
                                localErrorIndex = 54
                            End If

                            'Build the array to send from the data we have stored in colTrendData and colTrendTime for each parameter listed in ChartDataPens
                            'Add dynamic control properties changing commands (from timer tick)
                            localErrorIndex = 55
                            ChartDataPens.SendArray(0) = 2
                            If ChartDataPens.SamplesOnly Then
                                ' In this method, samples-only builds increment MatchingIndex
                                ' every time, while timed incremental builds keep the value 1 set
                                ' by the full build.
                                ChartDataPens.MatchingIndex += 1
                                ChartDataPens.SendArray(2) = 7
                            Else
                                ChartDataPens.SendArray(2) = 1
                            End If
                            ChartDataPens.SendArray(1) = ChartDataPens.MatchingIndex
                            ChartDataPens.SendArray(3) = NumberOfValues
                            ChartDataPens.SendArray(4) = ChartDataPens.NumberOfPens
                            ' Slot 5 is 0 in every incremental build; slot 3 carries the count
                            ' instead.
                            ChartDataPens.SendArray(5) = 0
                            ChartDataPens.SendArray(6) = LastDateTimeSent
                            ChartDataPens.SendArray(7) = GlobalNewestTime
                            If ChartDataPens.SamplesOnly Then
                                ChartDataPens.SendArray(8) = 0.0000001#
                            Else
                                ChartDataPens.SendArray(8) = (ChartDataPens.UpdateRate / 1000)
                            End If
                            ChartDataPens.SendArray(9) = (ChartDataPens.TimeFrame / 1000)
                            If LicenseScanned Then
                                If TrendNET_License And WebTrend_License Then
                                    If FullyLicensed Then
                                        ChartDataPens.SendArray(10) = 4
                                    Else
                                        ChartDataPens.SendArray(10) = 2
                                    End If
                                ElseIf TrendNET_License Then
                                    If FullyLicensed Then
                                        ChartDataPens.SendArray(10) = 1
                                    Else
                                        ChartDataPens.SendArray(10) = 2
                                    End If
                                ElseIf WebTrend_License Then
                                    If FullyLicensed Then
                                        ChartDataPens.SendArray(10) = 3
                                    Else
                                        ChartDataPens.SendArray(10) = 2
                                    End If
                                Else
                                    ChartDataPens.SendArray(10) = 0
                                End If
                            Else
                                ChartDataPens.SendArray(10) = 4
                            End If

                            localErrorIndex = 56
                            Dim PenOffset As Integer = 0
                            ' PenOffset is where the values start after the header: 3·pens for
                            ' samples-only, pens for timed, and 0 for versions below 2.
                            If ChartDataPens.VersionForDataArray >= 2 Then
                                For PenIndex = 0 To ChartDataPens.NumberOfPens - 1
                                    ChartDataPens.SendArray(m_NumberOfHeaderRows + PenIndex) = ChartDataPens.Tags(PenIndex)
                                Next

                                If ChartDataPens.SamplesOnly Then
                                    For PenIndex = 0 To ChartDataPens.NumberOfPens - 1
                                        ' NumberOfValues here is TotalSamples, so when no pen has
                                        ' new samples every counter is written as zero.
                                        If NumberOfValues > 0 Then
                                            ChartDataPens.SendArray(m_NumberOfHeaderRows + ChartDataPens.NumberOfPens + PenIndex) = FirstSampleIndex(PenIndex)
                                            ChartDataPens.SendArray(m_NumberOfHeaderRows + ChartDataPens.NumberOfPens * 2 + PenIndex) = SamplesCount(PenIndex)
                                        Else
                                            ChartDataPens.SendArray(m_NumberOfHeaderRows + ChartDataPens.NumberOfPens + PenIndex) = 0
                                            ChartDataPens.SendArray(m_NumberOfHeaderRows + ChartDataPens.NumberOfPens * 2 + PenIndex) = 0
                                        End If
                                    Next
                                    PenOffset = ChartDataPens.NumberOfPens * 3
                                Else
                                    PenOffset = ChartDataPens.NumberOfPens
                                End If
                            End If

                            localErrorIndex = 57
                            If NumberOfValues > 0 Then
                                localErrorIndex = 58
                                If ChartDataPens.SamplesOnly Then
                                    localErrorIndex = 59
                                    ' Samples are packed in pen order right after the per-pen
                                    ' slots, matching the offsets written above; pens with no new
                                    ' samples take no space.
                                    Dim ParmIndex As Integer = m_NumberOfHeaderRows + PenOffset
                                    For PenIndex = 0 To ChartDataPens.NumberOfPens - 1
                                        Dim SendTags As Boolean = False
                                        If ChartDataPens.Tags(PenIndex) <> "" Then
                                            If colTrendData.ContainsKey(ChartDataPens.Tags(PenIndex)) Then
                                                'we have a valid data set to add
                                                SendTags = True
                                            End If
                                        End If
                                        If FirstSampleIndex(PenIndex) > 0 Then
                                            'collect the samples
                                            Dim NewSampleArray(FirstSampleIndex(PenIndex) - 1) As Object
                                            If SendTags Then
                                                TrendDataList = colTrendData(ChartDataPens.Tags(PenIndex))
                                                TrendTimeList = colTrendTime(ChartDataPens.Tags(PenIndex))
                                                Dim ListSampleIndex As Integer = LastSampleIndex(PenIndex)
                                                ' Copies forward from LastSampleIndex and records
                                                ' the time of the last copied sample in
                                                ' LastSampleTimesSent, so the next build starts
                                                ' after it.
                                                For NewSampleArrayIndex As Integer = 0 To FirstSampleIndex(PenIndex) - 1
                                                    If ListSampleIndex >= TrendDataList.Count Then
                                                        If NewSampleArrayIndex <= 0 Then
                                                            Exit For
                                                        Else

                                                            ChartDataPens.LastSampleTimesSent(PenIndex) = ThisTime
                                                            Exit For
                                                        End If
                                                    Else
                                                        ThisTime = TrendTimeList(ListSampleIndex)
                                                        If TrendDataList(ListSampleIndex) Is Nothing Then
                                                            NewSampleArray(NewSampleArrayIndex) = Double.MinValue
                                                        Else
                                                            NewSampleArray(NewSampleArrayIndex) = TrendDataList(ListSampleIndex)
                                                        End If
                                                        If NewSampleArrayIndex = FirstSampleIndex(PenIndex) - 1 Then
                                                            ChartDataPens.LastSampleTimesSent(PenIndex) = ThisTime
                                                        End If
                                                        ListSampleIndex += 1
                                                    End If
                                                Next
                                                Array.Copy(NewSampleArray, 0, ChartDataPens.SendArray, ParmIndex, FirstSampleIndex(PenIndex))
                                                ParmIndex += FirstSampleIndex(PenIndex)
                                            Else
                                                For SampleArrayIndex As Integer = 0 To FirstSampleIndex(PenIndex) - 1
                                                    NewSampleArray(SampleArrayIndex) = Double.MinValue
                                                Next
                                                Array.Copy(NewSampleArray, 0, ChartDataPens.SendArray, ParmIndex, FirstSampleIndex(PenIndex))
                                                ParmIndex += FirstSampleIndex(PenIndex)
                                            End If
                                        End If
                                    Next
                                Else
                                    localErrorIndex = 60
                                    For PenIndex = 0 To ChartDataPens.NumberOfPens - 1
                                        Dim SendTags As Boolean = False
                                        If ChartDataPens.Tags(PenIndex) <> "" Then
                                            If colTrendData.ContainsKey(ChartDataPens.Tags(PenIndex)) Then
                                                'we have a valid data set to add
                                                SendTags = True
                                            End If
                                        End If
                                        If SendTags Then
                                            'Put the list of data points in a fixed array of doubles - interpolating missing points using the last known value
                                            Dim tmpValueArray(NumberOfValues - 1) As Object
                                            TrendDataList = colTrendData(ChartDataPens.Tags(PenIndex))
                                            TrendTimeList = colTrendTime(ChartDataPens.Tags(PenIndex))
                                            Dim UpdateRateTicks As Long = CLng(ChartDataPens.UpdateRate * 10000)

                                            tmpValueArray(0) = Double.MinValue
                                            Dim NewestIndex As Integer = 0
                                            Dim HaveNewestIndex As Boolean = False
                                            Dim HoldLastValue As Boolean = False

                                            For ListIndex = TrendDataList.Count - 1 To 0 Step -1
                                                ThisTime = TrendTimeList(ListIndex)
                                                ' The test is >= here but > in the full build, so a
                                                ' point exactly at the previous end can serve as the
                                                ' seed.
                                                If LongestDate >= ThisTime Then
                                                    NewestIndex = ListIndex
                                                    HaveNewestIndex = True
                                                    Exit For
                                                End If
                                            Next

                                            ' If every point is newer than the previous end, the
                                            ' oldest is used and its value lands in slot 0; unlike
                                            ' the full build, no Double.MinValue gap is written
                                            ' before it.
                                            If TrendDataList.Count > 0 Then
                                                If HaveNewestIndex = False Then
                                                    'No data has been found outside the shortest/longest time frame
                                                    'Just apply the last known value from the first value in the trend data list
                                                    NewestIndex = 0
                                                    HaveNewestIndex = True
                                                End If
                                            End If

                                            Dim currentLastArrayIndex As Integer = 0
                                            Dim LastArrayTime As DateTime = LastDateTimeSent
                                            For ListIndex = NewestIndex To TrendDataList.Count - 1
                                                If currentLastArrayIndex >= NumberOfValues Then
                                                    HoldLastValue = False
                                                    Exit For
                                                End If
                                                localErrorIndex = 61
                                                ThisTime = TrendTimeList(ListIndex)
                                                localErrorIndex = 62
                                                If ListIndex = NewestIndex Then
                                                    localErrorIndex = 63
                                                    'ListIndex is marginally newer than LastArrayTime
                                                    If TrendDataList(ListIndex) Is Nothing Then
                                                        tmpValueArray(currentLastArrayIndex) = Double.MinValue
                                                    Else
                                                        tmpValueArray(currentLastArrayIndex) = TrendDataList(ListIndex)
                                                    End If
                                                    If ThisTime >= LastArrayTime Then
                                                        'Data Point is later than the Current Array Time - increment the current array time and array index
                                                        HoldLastValue = False
                                                        currentLastArrayIndex += 1
                                                        LastArrayTime = LastArrayTime.AddTicks(UpdateRateTicks)
                                                    Else
                                                        'record point, index not actually incremented yet
                                                        HoldLastValue = True
                                                    End If
                                                Else
                                                    localErrorIndex = 64
                                                    'ListIndex is newer than the step of LastArrayTime - we need to interpolate all values between
                                                    While LastArrayTime < ThisTime
                                                        'Fill in from LastArrayTime to ThisTime in steps of UpdateRateTicks with the (currentLastArrayIndex - 1) value. If currentLastArrayIndex = 0, use tmpValueArray(0)
                                                        If currentLastArrayIndex = 0 Or HoldLastValue Then
                                                            currentLastArrayIndex += 1
                                                            LastArrayTime = LastArrayTime.AddTicks(UpdateRateTicks)
                                                            HoldLastValue = False
                                                        End If
                                                        If currentLastArrayIndex >= NumberOfValues Then
                                                            HoldLastValue = False
                                                            Exit While
                                                        End If
                                                        tmpValueArray(currentLastArrayIndex) = tmpValueArray(currentLastArrayIndex - 1)
                                                        If ThisTime >= LastArrayTime Then
                                                            'Keep increasing LastArrayTime until it is later than the next trend point so we can move to the next trend point
                                                            currentLastArrayIndex += 1
                                                            LastArrayTime = LastArrayTime.AddTicks(UpdateRateTicks)
                                                            HoldLastValue = False
                                                        Else
                                                            HoldLastValue = True
                                                        End If
                                                    End While

                                                    localErrorIndex = 65
                                                    If currentLastArrayIndex < NumberOfValues Then
                                                        'We are at the current ThisTime stop or past it. currentLastArrayIndex has not yet filled the last element of the array
                                                        If TrendDataList(ListIndex) Is Nothing Then
                                                            tmpValueArray(currentLastArrayIndex) = Double.MinValue
                                                        Else
                                                            tmpValueArray(currentLastArrayIndex) = TrendDataList(ListIndex)
                                                        End If
                                                        If ThisTime >= LastArrayTime Then
                                                            'ThisTime is after the current time step tmpValueArray(currentLastArrayIndex)
                                                            currentLastArrayIndex += 1
                                                            LastArrayTime = LastArrayTime.AddTicks(UpdateRateTicks)
                                                            HoldLastValue = False
                                                        Else
                                                            'HoldLastValue to record this point
                                                            HoldLastValue = True
                                                        End If
                                                    End If
                                                End If
                                                localErrorIndex = 66
                                            Next

                                            localErrorIndex = 67
                                            ' Closing the open slot and repeating the last value
                                            ' fills the rest. An empty list leaves every slot as
                                            ' the Double.MinValue placed in slot 0.
                                            If currentLastArrayIndex = 0 Or HoldLastValue Then
                                                currentLastArrayIndex += 1
                                                LastArrayTime = LastArrayTime.AddTicks(UpdateRateTicks)
                                                HoldLastValue = False
                                            End If
                                            localErrorIndex = 68
                                            While currentLastArrayIndex < NumberOfValues
                                                tmpValueArray(currentLastArrayIndex) = tmpValueArray(currentLastArrayIndex - 1)
                                                currentLastArrayIndex += 1
                                                LastArrayTime = LastArrayTime.AddTicks(UpdateRateTicks)
                                            End While

                                            ' The block for pen PenIndex starts at header +
                                            ' PenOffset + NumberOfValues·PenIndex.
                                            Array.Copy(tmpValueArray, 0, ChartDataPens.SendArray, m_NumberOfHeaderRows + PenOffset + (NumberOfValues * PenIndex), NumberOfValues)
                                        Else
                                            For ValueIndex As Integer = 0 To NumberOfValues - 1
                                                ChartDataPens.SendArray(m_NumberOfHeaderRows + PenOffset + (NumberOfValues * PenIndex) + ValueIndex) = Double.MinValue
                                            Next
                                        End If
                                    Next
                                End If
                                localErrorIndex = 69
                                ' A build with at least one new value or sample is marked ready. A
                                ' samples-only build with nothing new is still marked ready and
                                ' advances LastDateTimeSent, while a timed build with no whole
                                ' interval elapsed leaves SendReady False and LastDateTimeSent
                                ' unchanged.
                                ChartDataPens.LastDateTimeSent = GlobalNewestTime
                                ChartDataPens.SendReady = True

                            ElseIf ChartDataPens.SamplesOnly Then
                                localErrorIndex = 70
                                ChartDataPens.LastDateTimeSent = GlobalNewestTime
                                ChartDataPens.SendReady = True
                            End If
                        End If
                        localErrorIndex = 71
                    End If
                Next
            End SyncLock
            End SyncLock
            End SyncLock

        Catch Ex As Exception
            ' An exception stops the loop over instances: the failing instance keeps SendReady
            ' False, and later instances are not processed this call and keep whatever SendReady
            ' they already had. The step number in the log shows where the failure happened.
            If m_LogErrors Then LogError("ClassTrend: PrepareSendData: Main Exception: Error Step: " & localErrorIndex.ToString & " " & Ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the stored history of each listed path but keeps the keys, so the paths stay
    ''' registered and ProcessDataIn keeps storing new points for them. Unknown paths are ignored.
    ''' </summary>
    Friend Sub ResetSamplesOnlyTrendPoints(ByVal FullParameterPaths() As String)

        'Delete the samples in the parameter lists to preserve memory

        Try

            ' Locks are taken per path, so other users of the histories can run between paths. The
            ' inner Try keeps a failure on one path from stopping the rest.
            For Each ParmPath In FullParameterPaths
                SyncLock colTrendData
                    SyncLock colTrendTime
                        Try
                            If colTrendData.ContainsKey(ParmPath) Then
                                'Trend does exist
                                CType(colTrendData(ParmPath), List(Of Object)).Clear()
                                CType(colTrendTime(ParmPath), List(Of Object)).Clear()
                            End If
                        Catch ex As Exception
                            If m_LogErrors Then LogError("ClassTrend: ResetSamplesOnlyTrendPoints: Exception: " & ex.Message)
                        End Try
                    End SyncLock
                End SyncLock
            Next

        Catch Ex As Exception
            ' Reached only when iterating FullParameterPaths itself fails, e.g. for a Nothing
            ' array.
            If m_LogErrors Then LogError("ClassTrend: ResetSamplesOnlyTrendPoints: Main Exception: " & Ex.Message)
        End Try

    End Sub


    'The next methods support write object to disk.

    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        'Read object from disk
        Try
            Dim i, ChartClassVersionNumber As Integer
            Dim PointKey, TimeKey As String
            Dim PointList, TimeList As ArrayList
            Dim PointListAsString As List(Of Object)

            ' The version number gates each field. Version 6 and up restore
            ' LongestActualTrendTimeFrame, version 7 reads separate value and time lists, versions
            ' 5 and 6 split stored ClassValueAndTimestamp pairs, versions 1 to 4 restore only the
            ' ready flag, and below 1 nothing but the version is read.
            ChartClassVersionNumber = info.GetInt32("ChartClassVersionNumber")

            'Deserialize all variables here depending on version number.

            If ChartClassVersionNumber >= 6 Then
                ' Assigns LongestActualTrendTimeFrame directly, so a loaded value can be lower
                ' than one RefreshChart had raised it to.
                LongestActualTrendTimeFrame = info.GetDouble("LongestActualTrendTimeFrame")
            End If

            If ChartClassVersionNumber >= 1 Then
                'Version 7 stores values and times in separate collections - version 5 stored value and timestamp pairs
                SyncLock colTrendData
                    SyncLock colTrendTime
                        If ChartClassVersionNumber >= 7 Then
                            ' The For bound is evaluated once. Each stored list is copied into a
                            ' fresh List(Of Object), and a Nothing list becomes empty. Value keys
                            ' and time keys are read separately, so PrepareSendData's paired
                            ' colTrendTime lookups only find their lists if the saved key sets
                            ' match.
                            For i = 0 To info.GetInt32("TrendPointsCount") - 1
                                PointKey = info.GetString("TrendPointsKey" & i.ToString)
                                Dim StoredPoints As List(Of Object) = CType(info.GetValue("TrendPointsValue" & i.ToString, GetType(List(Of Object))), List(Of Object))
                                Dim newList As New List(Of Object)
                                If StoredPoints IsNot Nothing Then
                                    For Each value In StoredPoints
                                        newList.Add(value)
                                    Next
                                End If
                                colTrendData.Add(PointKey, newList)
                            Next

                            For i = 0 To info.GetInt32("TrendTimesCount") - 1
                                TimeKey = info.GetString("TrendTimesKey" & i.ToString)
                                Dim StoredTimes As List(Of Object) = CType(info.GetValue("TrendTimesValue" & i.ToString, GetType(List(Of Object))), List(Of Object))
                                Dim newList As New List(Of Object)
                                If StoredTimes IsNot Nothing Then
                                    For Each value In StoredTimes
                                        newList.Add(value)
                                    Next
                                End If
                                colTrendTime.Add(TimeKey, newList)
                            Next
                        ElseIf ChartClassVersionNumber >= 5 Then
                            ' Versions 5 and 6 stored one ArrayList of value-and-timestamp pairs
                            ' per key. They are split into the two parallel lists under the same
                            ' key, so both dictionaries get matching keys in this branch.
                            For i = 0 To info.GetInt32("TrendPointsCount") - 1
                                PointKey = info.GetString("TrendPointsKey" & i.ToString)
                                PointList = CType(info.GetValue("TrendPointsValue" & i.ToString, GetType(ArrayList)), ArrayList)
                                PointListAsString = New List(Of Object)
                                If PointList IsNot Nothing Then
                                    For Each value In PointList
                                        PointListAsString.Add(value)
                                    Next
                                End If
                                Dim valueList As New List(Of Object)
                                Dim TimeStampList As New List(Of Object)
                                ' The typed For Each casts every element to
                                ' ClassValueAndTimestamp, and any other type throws and ends the
                                ' load through the Catch.
                                For Each pointTime As ClassValueAndTimestamp In PointListAsString
                                    valueList.Add(pointTime.Value)
                                    TimeStampList.Add(pointTime.TimeStamp)
                                Next
                                colTrendData.Add(PointKey, valueList)
                                colTrendTime.Add(PointKey, TimeStampList)
                            Next
                        End If
                    End SyncLock
                End SyncLock
                ' Read for every version from 1 up, including versions 1 to 4, where no history is
                ' loaded.
                m_ReadyForData = info.GetBoolean("ReadyForData")
            End If

            m_NumberOfHeaderRows = 11
            m_NumberOfFieldsPerPoint = 3

            ' Set last, so it is True only when every read above succeeded.
            m_FromLoad = True

        Catch ex As Exception
            ' A failed read leaves the object partly loaded with whatever was added before the
            ' failure, and no exception reaches the formatter.
            If m_LogErrors Then LogError("ClassTrend: New: Main Exception: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes version 7 data: LongestActualTrendTimeFrame, then each dictionary as a count plus
    ''' indexed key and list entries, then the ready flag. Chart instances and the inbound queue are
    ''' not written, so after loading, PrepareSendData builds nothing until charts are registered
    ''' again through RefreshChart.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        'Write the object to disk
        Dim i As Integer
        Try
            ' The constructor reads LongestActualTrendTimeFrame only from version 6 and the
            ' separate lists only from version 7, so a new number here needs a matching branch
            ' there.
            Dim ChartClassVersionNumber As Integer = 7   'Indicates current version of the chart class data.
            info.AddValue("ChartClassVersionNumber", ChartClassVersionNumber)
            info.AddValue("LongestActualTrendTimeFrame", LongestActualTrendTimeFrame)
            'Chart class version control allows for future modifications to datamembers of this class without disturbing chart configs stored in existing .oas files.

            'serialize TrendData
            SyncLock colTrendData
                SyncLock colTrendTime
                    info.AddValue("TrendPointsCount", colTrendData.Count)
                    i = 0
                    ' The index i gives each entry a unique name. The lists themselves are handed
                    ' to the SerializationInfo while both history locks are held.
                    For Each trendPointPair As KeyValuePair(Of String, Object) In colTrendData
                        info.AddValue("TrendPointsKey" & i.ToString, trendPointPair.Key)
                        info.AddValue("TrendPointsValue" & i.ToString, trendPointPair.Value)
                        i += 1
                    Next

                    'serialize TrendTime
                    info.AddValue("TrendTimesCount", colTrendTime.Count)
                    i = 0
                    For Each trendTimePair As KeyValuePair(Of String, Object) In colTrendTime
                        info.AddValue("TrendTimesKey" & i.ToString, trendTimePair.Key)
                        info.AddValue("TrendTimesValue" & i.ToString, trendTimePair.Value)
                        i += 1
                    Next
                End SyncLock
            End SyncLock

            info.AddValue("ReadyForData", m_ReadyForData)
        Catch ex As Exception
            ' Errors are logged and swallowed, so the written data can be incomplete, for example
            ' missing ReadyForData.
            If m_LogErrors Then LogError("ClassTrend: GetObjectData: Main Exception: " & ex.Message)
        End Try
    End Sub

End Class
