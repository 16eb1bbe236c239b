Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Globalization
Imports System.Text

Friend Class OASTrends
    ''' <summary>
    ''' Latch for history system error 003. GetDatabaseData sets it when queuing a request throws.
    ''' The next request that queues without error logs a single clearing entry for 003 and resets
    ''' the latch.
    ''' </summary>
    Private Shared m_SystemErrorHistoryTrend3 As Boolean
    ''' <summary>
    ''' Same latch for system error 004. It is set when GetDatabaseData fails in its outer handler,
    ''' and cleared with a single OK log entry after the next successful table build.
    ''' </summary>
    Private Shared m_SystemErrorHistoryTrend4 As Boolean
    ''' <summary>
    ''' When True, GetDatabaseData sends Oracle requests to ReadDBQueue_45 rather than
    ''' ReadDBQueue_Local. It starts False and nothing in this class changes it.
    ''' </summary>
    Private Shared UseOracle45Routines_ReadDB As Boolean = False
    ''' <summary>
    ''' Maps a chart GUID to its ClassChartDataPensHistory for history charts. The Process methods
    ''' create or reset entries, SafeInvokeTrendDataEvent fills their queues and
    ''' localSyncGetChartData empties them. Wherever both history maps are locked together, this one
    ''' is taken first and m_colHistoryChartLastPolled second, so nested locking in this class never
    ''' takes them in the opposite order.
    ''' </summary>
    Friend Shared m_colHistoryChartInstanceGUIDs As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps a chart GUID to the UTC time it was last polled or registered. Every history request
    ''' prunes entries older than ten minutes, together with their m_colHistoryChartInstanceGUIDs
    ''' entry, so a chart must keep being polled through SyncGetChartData to keep its pens.
    ''' </summary>
    Friend Shared m_colHistoryChartLastPolled As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Holds GUIDs whose history result is awaited by a blocking caller rather than a chart.
    ''' SafeInvokeTrendDataEvent checks it first; on a hit it removes the GUID and stores the array
    ''' in m_colGetDatabaseDataValues instead of a chart queue. The GUID must be added before the
    ''' query is issued.
    ''' </summary>
    Private Shared m_colGetDatabaseDataGUIDs As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Maps a GUID to its result array for blocking callers. SafeInvokeTrendDataEvent writes it
    ''' with data, or localGetDataLoggingData writes it with an error pair. The waiting function
    ''' polls this map and removes the entry when it takes the value.
    ''' </summary>
    Private Shared m_colGetDatabaseDataValues As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Incremented every time this class asks TrendDataForCharts to remove a chart instance,
    ''' whether a client requested it or SafeInvokeTrendDataEvent forced it.
    ''' </summary>
    Friend Shared CountOfRemoveTrendBroadcasts As Long = 0
    ''' <summary>
    ''' Incremented once per call to SafeInvokeTrendDataEvent, before the array is validated.
    ''' </summary>
    Friend Shared CountOfSafeInvokeTrendDataEvent As Long = 0
    ''' <summary>
    ''' Maps a GUID to {UseDateAndTimeField, field names} for a data logging request.
    ''' localGetDataLoggingData stores it before the query, and SecureGetDataLoggingData collects it
    ''' right after the values arrive.
    ''' </summary>
    Private Shared m_colGetDataLoggingDataFields As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Set by localSyncRefreshChartData to the number of trend point paths it handed to
    ''' TrendDataForCharts on the last full registration.
    ''' </summary>
    Friend Shared CountOfTrendPointsMonitored As Integer = 0
    ''' <summary>
    ''' The single shared trend cache. Its colTrendData and colTrendTime are parallel per-tag lists
    ''' of values and timestamps (same key, same index). Its m_colChartInstanceGUIDs maps real-time
    ''' chart GUIDs to their ClassChartDataPens.
    ''' </summary>
    Friend Shared TrendDataForCharts As New ClassTrend
    ''' <summary>
    ''' Gates StoreRealTimeTrends and CheckIfRetainTrendsDirectoryExists; LoadRealTimeTrends does
    ''' not check it.
    ''' </summary>
    Friend Shared EnableRetainTrendsFile As Boolean = False
    ''' <summary>
    ''' Retain file location. A value starting with a single backslash is resolved against
    ''' OASSystem.baseDir with that backslash removed. A value starting with two backslashes, or
    ''' anything else, is used as given.
    ''' </summary>
    Friend Shared RetainTrendsFilePath As String = "\RetainValues" & IO.Path.DirectorySeparatorChar & "OAS.RealTimeTrends"
    Friend Shared RetainTrendsFrequency As Integer = 0
    Friend Shared m_RetainTrendsFrequencyLastTime As Date = OASTime.dt1970
    Friend Shared WebTrendLastValues As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Public entry for registering or refreshing a real-time chart. Arguments are forwarded
    ''' unchanged; the security filtering happens in localSyncRefreshChartData.
    ''' </summary>
    Friend Shared Sub SecureSyncRefreshChartData(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal UpdateRate As Double, ByVal TimeFrame As Double, ByVal TrendTags() As String, ByVal NewVersionForDataArray As Integer)
        localSyncRefreshChartData(SecUserName, SecPasswordEncrypted, ChartInstanceGUID, UpdateRate, TimeFrame, TrendTags, NewVersionForDataArray)
    End Sub

    ''' <summary>
    ''' Registers a real-time chart and resets its pending queue. The filtered tag list goes to
    ''' RefreshChart. If the cache was empty, every configured trend point is registered and the
    ''' chart is refreshed again with the points present. Finally the chart's queue is cleared and
    ''' marked for sync, so SafeInvokeTrendDataEvent starts filling it. Requests arriving while
    ''' StartDelayCount is below StartDelayTarget are dropped without logging.
    ''' </summary>
    Private Shared Sub localSyncRefreshChartData(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal UpdateRate As Double, ByVal TimeFrame As Double, ByVal TrendTags() As String, ByVal NewVersionForDataArray As Integer)
        ' Refreshes a Chart by getting all of the trend data in the TimeFrame
        If OASRuntime.StartDelayCount >= OASRuntime.StartDelayTarget Then
            Try
                ' CheckTrendPoints returns the subset of tags this user may trend. Nothing means
                ' none are allowed, so no chart is created or reset.
                TrendTags = OASSecurity.Securities.CheckTrendPoints(SecUserName, SecPasswordEncrypted, TrendTags)
                If TrendTags Is Nothing Then Exit Sub

                Dim ParameterPath As String

                SyncLock OASTags.hashTableOfRefreshValues
                    For Each ParameterPath In TrendTags
                        Try
                            If ParameterPath.StartsWith("DirectOPC:") Then
                            End If
                        Catch ex As Exception
                            If OASLogs.m_LogErrors Then OASLogs.LogError("ProcessTagsToRefresh Exception: " & ex.Message)
                        End Try
                    Next
                End SyncLock

                ' RefreshChart returns True only when the cache held no tags before the call, for
                ' example the first chart after the cache starts empty. In that case all trend
                ' point tags are loaded below.
                If RefreshChart(ChartInstanceGUID, UpdateRate, TimeFrame, TrendTags, NewVersionForDataArray) Then
                    Dim tagNameList As New List(Of String)

                    Try
                        SyncLock ModuleCommon.TagsToRefreshFromTrendHashTable
                            ' Element 0 of the result holds tag names and element 1 the paths
                            ' registered as trend points. The names are recorded in
                            ' TagsToRefreshFromTrendHashTable while its lock is held.
                            Dim TagParameterList = OASTags.BaseGroup.GetTrendPointTagNamesAndParameterList("", "", True, True)
                            If TagParameterList IsNot Nothing Then
                                If TagParameterList.GetLength(0) > 0 Then
                                    For Each TagName As String In TagParameterList(0)
                                        ' Only unseen names are added, with False, so names
                                        ' already present keep whatever value other code has set.
                                        If Not ModuleCommon.TagsToRefreshFromTrendHashTable.ContainsKey(TagName) Then
                                            ModuleCommon.TagsToRefreshFromTrendHashTable.Add(TagName, False)
                                        End If
                                    Next
                                    ' Each entry of element 1 is converted with CStr before being
                                    ' handed to AddTrendPoints.
                                    tagNameList.AddRange(TagParameterList(1).Select(Function(o) CStr(o)))
                                End If
                            End If
                        End SyncLock
                        CountOfTrendPointsMonitored = tagNameList.Count
                        ' Points are added before the second RefreshChart so the chart is built
                        ' against a cache that now holds its tags.
                        TrendDataForCharts.AddTrendPoints(tagNameList.ToArray)
                        TrendDataForCharts.RefreshChart(ChartInstanceGUID, TrendTags, TimeFrame, UpdateRate, NewVersionForDataArray)
                    Catch ex As Exception
                        If OASLogs.m_LogErrors Then OASLogs.LogError("localSyncRefreshChartData: Base Exception: ChartInstanceGUID: " & ChartInstanceGUID & "Exception: " & ex.Message)
                    End Try

                End If

                ' Done and SyncConnection are set and the queue is cleared after the refresh, so
                ' the next poll through SyncGetChartData sees only arrays broadcast from this
                ' point on. SyncConnection True is what makes SafeInvokeTrendDataEvent queue
                ' arrays for this chart instead of removing it.
                Dim datasource As ClassChartDataPens = Nothing

                SyncLock TrendDataForCharts.m_colChartInstanceGUIDs
                    If TrendDataForCharts.m_colChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then
                        datasource = TrendDataForCharts.m_colChartInstanceGUIDs(ChartInstanceGUID)
                    End If
                End SyncLock
                If datasource IsNot Nothing Then
                    datasource.Done = True
                    datasource.SyncConnection = True
                    SyncLock datasource.queueSyncMessages
                        datasource.queueSyncMessages.Clear()
                    End SyncLock
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncRefreshChartData: Main Exception: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the chart in the shared cache and reports whether the cache was empty beforehand.
    ''' The flag is captured before the refresh, so a refresh that throws is logged and the captured
    ''' flag is still returned. Only a failure outside that inner handler returns False.
    ''' </summary>
    Private Shared Function RefreshChart(ByVal ChartInstanceGUID As String, ByVal UpdateRate As Double, ByVal TimeFrame As Double, ByVal TrendTags() As String, ByVal NewVersionForDataArray As Integer) As Boolean
        Try
            Dim ReturnValue As Boolean = False
            Try
                If TrendDataForCharts.colTrendData.Count < 1 Then ReturnValue = True
                TrendDataForCharts.RefreshChart(ChartInstanceGUID, TrendTags, TimeFrame, UpdateRate, NewVersionForDataArray)
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("RefreshChart: ChartInstanceGUID: " & ChartInstanceGUID & "Exception: " & ex.Message)
            End Try
            Return ReturnValue
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: RefreshChart: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Polling entry for chart clients; forwards to localSyncGetChartData.
    ''' </summary>
    Friend Shared Function SyncGetChartData(ByVal ChartInstanceGUID As String, ByVal UpdateRate As Double, ByVal TimeFrame As Double, ByVal FromGetWebTrendData As Boolean, ByVal UseProtobuf As Boolean) As Object
        Return localSyncGetChartData(ChartInstanceGUID, UpdateRate, TimeFrame, FromGetWebTrendData, UseProtobuf)
    End Function
    ''' <summary>
    ''' Builds one poll reply by draining the history queue and then the real-time queue for the
    ''' GUID. Without protobuf the reply is an Object array {version, row count, row, row, ...},
    ''' with TimeStampIsUTC appended for non-web callers. With protobuf the same rows become
    ''' OAS_Value arrays inside a Chart_Data. Version is 1 for web trend requests and 2 otherwise.
    ''' Example: two history rows and three real-time rows for a non-web caller give {2, 5, r1, r2,
    ''' r3, r4, r5, TimeStampIsUTC}.
    ''' </summary>
    Private Shared Function localSyncGetChartData(ByVal ChartInstanceGUID As String, ByVal UpdateRate As Double, ByVal TimeFrame As Double, ByVal FromGetWebTrendData As Boolean, ByVal UseProtobuf As Boolean) As Object
        Try
            Dim values_Return As New List(Of Object)
            Dim chartData As New BrilaRel.Chart_Data
            Dim chartRows As New List(Of BrilaRel.Array_of_OAS_Values)
            Dim numberOfValueArrays As Integer = 0
            SyncLock m_colHistoryChartInstanceGUIDs
                SyncLock m_colHistoryChartLastPolled
                    ' Stamping the poll time keeps this GUID out of the ten-minute prune run by
                    ' the history Process methods. It is stamped even when no history pens exist
                    ' yet.
                    If m_colHistoryChartLastPolled.ContainsKey(ChartInstanceGUID) Then
                        m_colHistoryChartLastPolled(ChartInstanceGUID) = Date.UtcNow
                    Else
                        m_colHistoryChartLastPolled.Add(ChartInstanceGUID, Date.UtcNow)
                    End If

                    Dim pensHistory As ClassChartDataPensHistory = Nothing
                    If m_colHistoryChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then pensHistory = m_colHistoryChartInstanceGUIDs(ChartInstanceGUID)
                    If pensHistory IsNot Nothing Then
                        Try
                            ' Queued arrays are returned only once a history Process method has
                            ' set SyncConnection on these pens.
                            If pensHistory.SyncConnection Then
                                If FromGetWebTrendData Then
                                    If UseProtobuf Then
                                        chartData.Version = 1
                                    Else
                                        values_Return.Add(1)
                                    End If
                                Else
                                    If UseProtobuf Then
                                        chartData.Version = 2
                                    Else
                                        values_Return.Add(2)
                                    End If
                                End If
                                ' Index 1 is a placeholder count, overwritten once rows from both
                                ' queues have been counted.
                                If Not UseProtobuf Then values_Return.Add(numberOfValueArrays)
                                If OASLogs.m_LogTransactionsReadDB AndAlso numberOfValueArrays > 0 Then OASLogs.LogCustomString("ReadDB" & ChartInstanceGUID, "localSyncGetChartData: numberOfValueArrays: " & numberOfValueArrays.ToString)
                                ' Rows are dequeued until the queue is empty, and a dequeued item
                                ' that is Nothing is dropped without being counted. Each row is an
                                ' Object array, converted element by element into OAS_Value for
                                ' protobuf replies.
                                SyncLock pensHistory.queueSyncMessages
                                    While pensHistory.queueSyncMessages.Count > 0
                                        Dim tempValue As Object = Nothing
                                        pensHistory.queueSyncMessages.TryDequeue(tempValue)
                                        Dim chartRow As Object() = CType(tempValue, Object())
                                        If chartRow IsNot Nothing Then
                                            numberOfValueArrays = numberOfValueArrays + 1
                                            If UseProtobuf Then
                                                Dim OASValues(chartRow.Length - 1) As BrilaRel.OAS_Value
                                                For i1 = 0 To chartRow.Length - 1
                                                    OASValues(i1) = New BrilaRel.OAS_Value(chartRow(i1))
                                                Next i1
                                                Dim rowOfOASValues As New BrilaRel.Array_of_OAS_Values
                                                rowOfOASValues.OASValues = OASValues
                                                chartRows.Add(rowOfOASValues)
                                            Else
                                                values_Return.Add(chartRow)
                                            End If
                                        End If
                                    End While
                                End SyncLock
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                End SyncLock
            End SyncLock
            ' The second pass uses the real-time chart registered under the same GUID. A GUID can
            ' have both history pens and real-time pens, and their rows end up in one reply.
            Dim datasource As ClassChartDataPens = Nothing

            SyncLock TrendDataForCharts.m_colChartInstanceGUIDs
                If TrendDataForCharts.m_colChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then
                    datasource = TrendDataForCharts.m_colChartInstanceGUIDs(ChartInstanceGUID)
                End If
            End SyncLock

            If datasource IsNot Nothing Then
                Try
                    If datasource.SyncConnection Then
                        ' The header is written here only if the history pass did not already
                        ' write it, so a reply never carries two headers. In protobuf mode
                        ' values_Return stays empty and Version is simply set again.
                        If values_Return.Count < 1 Then
                            If FromGetWebTrendData Then
                                If UseProtobuf Then
                                    chartData.Version = 1
                                Else
                                    values_Return.Add(1)
                                End If
                            Else
                                If UseProtobuf Then
                                    chartData.Version = 2
                                Else
                                    values_Return.Add(2)
                                End If
                            End If
                            If Not UseProtobuf Then values_Return.Add(numberOfValueArrays)
                        End If
                        SyncLock datasource.queueSyncMessages
                            ' Rows from this queue continue the count started by the history pass
                            ' and go through the same conversion.
                            While datasource.queueSyncMessages.Count > 0
                                Dim tempValue As Object = Nothing
                                datasource.queueSyncMessages.TryDequeue(tempValue)
                                Dim chartRow As Object() = CType(tempValue, Object())
                                If chartRow IsNot Nothing Then
                                    numberOfValueArrays = numberOfValueArrays + 1
                                    If UseProtobuf Then
                                        Dim OASValues(chartRow.Length - 1) As BrilaRel.OAS_Value
                                        For i1 = 0 To chartRow.Length - 1
                                            OASValues(i1) = New BrilaRel.OAS_Value(chartRow(i1))
                                        Next i1
                                        Dim rowOfOASValues As New BrilaRel.Array_of_OAS_Values
                                        rowOfOASValues.OASValues = OASValues
                                        chartRows.Add(rowOfOASValues)
                                    Else
                                        values_Return.Add(chartRow)
                                    End If
                                End If
                            End While
                        End SyncLock
                    End If
                Catch ex As Exception

                End Try
            End If
            ' Protobuf replies always report Success True, even when no pens exist for the GUID
            ' and no rows are returned.
            If UseProtobuf Then
                If Not FromGetWebTrendData Then
                    chartData.TimeStampIsUTC = ModuleCommon.TimeStampIsUTC
                End If
                chartData.RowsOfOASValues = chartRows.ToArray
                chartData.Success = True
                Return chartData
            Else
                ' A count above 1 means a header was written, that is, at least one of the two
                ' pens had SyncConnection set. Otherwise the returned array is empty.
                If values_Return.Count > 1 Then
                    ' Replaces the placeholder with the combined row count from both passes; e.g.
                    ' 2 history rows plus 3 real-time rows gives 5.
                    values_Return(1) = numberOfValueArrays
                    If Not FromGetWebTrendData Then values_Return.Add(ModuleCommon.TimeStampIsUTC)
                End If
                Return values_Return.ToArray
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncGetChartData: Main Exception: " & ex.Message)
            ' On failure, protobuf callers get a new Chart_Data with Success left at its default,
            ' and other callers get Nothing.
            If UseProtobuf Then
                Return New BrilaRel.Chart_Data
            Else
                Return Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes a readable dump of the whole trend cache to the TrendCache custom log: each tag, its
    ''' value count and every timestamp/value pair, then the earliest and latest timestamps seen
    ''' across all tags.
    ''' </summary>
    Friend Shared Sub LogTrendCache()
        Try
            Dim B1 As New StringBuilder
            B1.AppendLine("Trend Values in RAM")
            B1.AppendLine()
            B1.Append("Time Log Generated: ")
            ' The header time follows the server's TimeStampIsUTC setting. The stored trend
            ' timestamps are printed as stored, without conversion.
            If ModuleCommon.TimeStampIsUTC Then
                B1.AppendLine(Date.UtcNow.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                B1.AppendLine("*** Time is UTC")
            Else
                B1.AppendLine(Date.Now.ToString("MM/dd/yyyy HH:mm:ss.fff"))
            End If
            B1.AppendLine()
            B1.Append("Longest Actual Time Frame: ")
            B1.AppendLine(ModuleCommon.LongestActualTrendTimeFrame.ToString)
            B1.AppendLine()
            ' Sentinels a thousand years out on either side, so the first real timestamp replaces
            ' each. With an empty cache these sentinels are what gets printed as earliest and
            ' latest.
            Dim EarliestTrendDataTime = Date.Now.AddYears(1000)
            Dim LatestTrendDataTime = Date.Now.AddYears(-1000)
            ' Locks values then times, the same order used by StoreRealTimeTrends and
            ' LoadRealTimeTrends.
            SyncLock TrendDataForCharts.colTrendData
                SyncLock TrendDataForCharts.colTrendTime
                    B1.Append("Number of Tags in Trend Cache: ")
                    B1.AppendLine(TrendDataForCharts.colTrendData.Count.ToString)
                    For Each tagEntry As KeyValuePair(Of String, Object) In TrendDataForCharts.colTrendData
                        B1.AppendLine()
                        B1.Append("Tag: ")
                        B1.AppendLine(tagEntry.Key.ToString)
                        Dim ValuesList = CType(tagEntry.Value, List(Of Object))
                        ' The time list under the same key is read by index alongside the values,
                        ' so it must have at least as many entries as the value list.
                        Dim TimeList = CType(TrendDataForCharts.colTrendTime(tagEntry.Key), List(Of Object))
                        B1.Append("Number of Values: ")
                        B1.AppendLine(ValuesList.Count.ToString)
                        Dim valueIndex As Integer
                        For valueIndex = 0 To ValuesList.Count - 1
                            Dim TrendTime As Date = CDate(TimeList(valueIndex))
                            If TrendTime < EarliestTrendDataTime Then EarliestTrendDataTime = TrendTime
                            If TrendTime > LatestTrendDataTime Then LatestTrendDataTime = TrendTime
                            B1.Append(TrendTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                            ' Nothing values get a NULL marker because calling ToString on them
                            ' would throw.
                            If ValuesList(valueIndex) Is Nothing Then
                                B1.AppendLine(", Value Is NULL")
                            Else
                                B1.Append(", ")
                                B1.AppendLine(ValuesList(valueIndex).ToString)
                            End If
                        Next
                    Next
                End SyncLock
            End SyncLock
            B1.AppendLine()
            B1.Append("Earliest Trend Time: ")
            B1.AppendLine(EarliestTrendDataTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
            B1.Append("Latest Trend Time: ")
            B1.AppendLine(LatestTrendDataTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
            OASLogs.LogCustomString("TrendCache", B1.ToString)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: LogTrendCache: Main Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Only enqueues the value. The cache sees it when ProcessTrendValues next drains
    ''' chartDataFromOtherQueue.
    ''' </summary>
    Friend Shared Sub UpdateTrendData(ByVal ParameterPath As String, ByVal Value As Object, ByVal TimeStamp As Date, ByVal Quality As Boolean)
        Dim TagDataForChart As New ClassTagData(ParameterPath, Value, Quality, TimeStamp)
        ModuleCommon.chartDataFromOtherQueue.Enqueue(TagDataForChart)
    End Sub

    ''' <summary>
    ''' Drains three producer queues in a fixed order: values from UpdateTrendData, from OPC value
    ''' processing, and from client raw values. Each non-empty batch goes to
    ''' TrendDataForCharts.UpdateValues as one array, so one queue's values are applied before the
    ''' next queue is read. An exception stops the remaining queues for this call; their items stay
    ''' queued, while items already taken for the failing batch are not put back.
    ''' </summary>
    Friend Shared Sub ProcessTrendValues(ByVal TimeStamp As Date)
        Try
            Dim tagDataArray() = Array.Empty(Of ClassTagData)()
            Dim tagDataArrayCount As Integer
            Dim tagDataQueueList = New List(Of ClassTagData)
            Dim tagData As ClassTagData
            Dim tagDataOPCValuesQueueList = New List(Of ClassTagData)
            Dim tagDataOPCValues As ClassTagData
            Dim tagDataAllClientRawValuesQueueList = New List(Of ClassTagData)
            Dim tagDataAllClientRawValues As ClassTagData

            For index = 0 To 2
                ' Reset on each pass so an array built for an earlier queue is not sent again when
                ' this queue is empty.
                tagDataArrayCount = 0
                Select Case index
                    Case 0
                        tagDataQueueList = New List(Of ClassTagData)
                        Dim value As Object = Nothing
                        ' TryDequeue runs until the queue is empty, so items enqueued while
                        ' draining join this batch.
                        While ModuleCommon.chartDataFromOtherQueue.TryDequeue(value)
                            tagData = CType(value, ClassTagData)
                            tagDataQueueList.Add(tagData)
                        End While
                        If tagDataQueueList.Count > 0 Then
                            tagDataArray = tagDataQueueList.ToArray
                            tagDataArrayCount = tagDataArray.Length
                        End If
                    Case 1
                        tagDataOPCValuesQueueList = New List(Of ClassTagData)
                        Dim value As Object = Nothing
                        While ModuleCommon.chartDataFromProcessOPCValuesQueue.TryDequeue(value)
                            tagDataOPCValues = CType(value, ClassTagData)
                            tagDataOPCValuesQueueList.Add(tagDataOPCValues)
                        End While
                        If tagDataOPCValuesQueueList.Count > 0 Then
                            tagDataArray = tagDataOPCValuesQueueList.ToArray
                            tagDataArrayCount = tagDataArray.Length
                        End If
                    Case 2
                        tagDataAllClientRawValuesQueueList = New List(Of ClassTagData)
                        Dim value As Object = Nothing
                        While ModuleCommon.chartDataFromProcessAllClientRawValuesQueue.TryDequeue(value)
                            tagDataAllClientRawValues = CType(value, ClassTagData)
                            tagDataAllClientRawValuesQueueList.Add(tagDataAllClientRawValues)
                        End While
                        If tagDataAllClientRawValuesQueueList.Count > 0 Then
                            tagDataArray = tagDataAllClientRawValuesQueueList.ToArray
                            tagDataArrayCount = tagDataArray.Length
                        End If

                End Select
                If tagDataArrayCount > 0 Then TrendDataForCharts.UpdateValues(tagDataArray)
            Next
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleOPCSystems: ProcessTrendValues: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the tags with empty credentials, then either runs the history request now or posts it
    ''' to the data log config queue. The GUID made for the queue entry is not awaited here, so the
    ''' caller returns at once.
    ''' </summary>
    Private Shared Sub SyncHistoryChartData(ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer, ByVal CallDirectly As Boolean)
        Try
            ' CheckTrendHistoryTags may replace or shrink the tag arrays. If no tags remain, no
            ' request is made.
            OASSecurity.Securities.CheckTrendHistoryTags("", "", HistoryTags, FullTagPaths, StatProcessing)
            If HistoryTags Is Nothing Then Exit Sub
            If HistoryTags.GetLength(0) < 1 Then Exit Sub
            ' Runs on the calling thread when CallDirectly is set or OASRuntime reports stopped;
            ' otherwise the request is queued.
            If CallDirectly Or OASRuntime.m_Stopped Then
                SyncHistoryChartDataProcess(ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateTime, EndDateTime, TimeFrame, SampleRate, HistoryMatchingIndex)
            Else
                ' The slots follow the parameter order of SyncHistoryChartDataProcess, and the
                ' entry is named after this method.
                Dim Values(8) As Object
                Values(0) = ChartInstanceGUID
                Values(1) = HistoryTags
                Values(2) = FullTagPaths
                Values(3) = StatProcessing
                Values(4) = StartDateTime
                Values(5) = EndDateTime
                Values(6) = TimeFrame
                Values(7) = SampleRate
                Values(8) = HistoryMatchingIndex
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASDataLog.m_DBConfigQueue
                    OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("SyncHistoryChartData", Values, ConfigRefValue))
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SyncHistoryChartData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Issues the history query, then registers the chart so results can be polled. Inside the
    ''' locks, stale charts are pruned first, then this GUID's poll time is stamped, then its pens
    ''' are created or reset with an empty queue and SyncConnection True. Results reach the pens
    ''' later through BroadcastTrendData.
    ''' </summary>
    Private Shared Sub SyncHistoryChartDataProcess(ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer, ByVal StartDateTime As Date, ByVal EndDateTime As Date, ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer)
        Try
            OASDataLog.DBs.HistoryChartData(ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateTime, EndDateTime, TimeFrame, SampleRate, HistoryMatchingIndex, False)
            SyncLock m_colHistoryChartInstanceGUIDs
                SyncLock m_colHistoryChartLastPolled
                    ' Anything not polled in the last ten minutes is treated as abandoned.
                    ' Example: at 12:00 UTC an entry stamped 11:49 is removed from both maps,
                    ' while one stamped 11:51 is kept.
                    Dim timeOutTime As Date = Date.UtcNow.AddMinutes(-10)
                    ' Keys are collected first and removed afterwards because a Dictionary cannot
                    ' be changed while it is being enumerated.
                    Dim itemsToRemove As New List(Of Object)
                    For Each keyValue As KeyValuePair(Of String, Object) In m_colHistoryChartLastPolled
                        If CDate(keyValue.Value) < timeOutTime Then itemsToRemove.Add(keyValue.Key)
                    Next keyValue
                    For Each key As String In itemsToRemove
                        ' Empty keys are left in place.
                        If key <> "" Then
                            m_colHistoryChartLastPolled.Remove(key)
                            Try
                                m_colHistoryChartInstanceGUIDs.Remove(key)
                            Catch
                            End Try
                        End If
                    Next key
                    ' The stamp comes after pruning, so the current chart is never pruned by its
                    ' own request.
                    If m_colHistoryChartLastPolled.ContainsKey(ChartInstanceGUID) Then
                        m_colHistoryChartLastPolled(ChartInstanceGUID) = Date.UtcNow
                    Else
                        m_colHistoryChartLastPolled.Add(ChartInstanceGUID, Date.UtcNow)
                    End If

                    Dim pensHistory As ClassChartDataPensHistory = Nothing
                    If m_colHistoryChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then pensHistory = m_colHistoryChartInstanceGUIDs(ChartInstanceGUID)
                    If pensHistory Is Nothing Then
                        pensHistory = New ClassChartDataPensHistory
                        m_colHistoryChartInstanceGUIDs.Add(ChartInstanceGUID, pensHistory)
                    Else
                        ' An existing chart is reused. Done is set and its queue is cleared below,
                        ' so rows from an earlier request are not mixed with this one.
                        pensHistory.Done = True
                    End If
                    pensHistory.SyncConnection = True
                    SyncLock pensHistory.queueSyncMessages
                        pensHistory.queueSyncMessages.Clear()
                    End SyncLock
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SyncHistoryChartData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Public entry for a history chart whose start and end are given as strings; forwards to
    ''' localSyncHistoryChartDataWithStrings.
    ''' </summary>
    Friend Shared Sub SecureSyncHistoryChartDataWithStrings(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer, ByVal DateAndTimeAsLocal As Boolean, ByVal CallDirectly As Boolean)
        localSyncHistoryChartDataWithStrings(SecUserName, SecPasswordEncrypted, ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateTime, EndDateTime, TimeFrame, SampleRate, HistoryMatchingIndex, DateAndTimeAsLocal, CallDirectly)
    End Sub

    ''' <summary>
    ''' Forwards to localSyncHistoryChartDataReturnAllData, which takes DateAndTimeAsLocal before
    ''' CallDirectly. The last two arguments are therefore passed in the reverse of this method's
    ''' own order.
    ''' </summary>
    Friend Shared Sub SecureSyncHistoryChartDataReturnAllData(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer, ByVal CallDirectly As Boolean, ByVal DateAndTimeAsLocal As Boolean)
        localSyncHistoryChartDataReturnAllData(SecUserName, SecPasswordEncrypted, ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateTime, EndDateTime, TimeFrame, SampleRate, HistoryMatchingIndex, DateAndTimeAsLocal, CallDirectly)
    End Sub

    ''' <summary>
    ''' Reads a whole data logging group once and blocks until the result arrives, keyed by a new
    ''' GUID. The queued entry holds the six arguments in the parameter order of
    ''' localGetDataLoggingData. That method either posts an error pair under the GUID or registers
    ''' it and issues the query, whose result SafeInvokeTrendDataEvent stores. Returns {"Error",
    ''' message} or {"Success", value array, field info}.
    ''' </summary>
    Friend Shared Function SecureGetDataLoggingData(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal GroupName As String, ByVal StartDateTime As Date, ByVal EndDateTime As Date) As Object()
        Dim returnValue(1) As Object
        Try
            Dim ChartInstanceGUID As String = Guid.NewGuid.ToString
            Dim Values(5) As Object
            Values(0) = SecUserName
            Values(1) = SecPasswordEncrypted
            Values(2) = ChartInstanceGUID
            Values(3) = GroupName
            Values(4) = StartDateTime
            Values(5) = EndDateTime
            Dim ConfigRefValue As String = Guid.NewGuid.ToString
            SyncLock OASDataLog.m_DBConfigQueue
                OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("GetDataLoggingData", Values, ConfigRefValue))
            End SyncLock
            ' Polls every 100 ms, but checks the ten-minute limit only once every 1001 polls, so a
            ' timeout is noticed up to about 100 seconds after the limit passes. With pure 100 ms
            ' sleeps, the sixth check (after 6006 polls, about 600.6 seconds) is the first to find
            ' the limit exceeded.
            Dim StartWaitingDateTime As Date = Date.UtcNow
            Dim counted As Integer = 0
            Dim ReturnedValue() As Object = Nothing
            Dim ReturnedFields() As Object = Nothing
            Dim exceedsTimeOut As Boolean = False
            Dim complete As Boolean = False
            While Not complete
                Threading.Thread.Sleep(100)
                SyncLock m_colGetDatabaseDataValues
                    ' Taking the value also takes and removes the field info stored under the same
                    ' GUID, so both leave their maps together.
                    If m_colGetDatabaseDataValues.ContainsKey(ChartInstanceGUID) Then
                        ReturnedValue = CType(m_colGetDatabaseDataValues(ChartInstanceGUID), Object())
                        m_colGetDatabaseDataValues.Remove(ChartInstanceGUID)
                        SyncLock m_colGetDataLoggingDataFields
                            If m_colGetDataLoggingDataFields.ContainsKey(ChartInstanceGUID) Then
                                ReturnedFields = CType(m_colGetDataLoggingDataFields(ChartInstanceGUID), Object())
                                m_colGetDataLoggingDataFields.Remove(ChartInstanceGUID)
                            End If
                        End SyncLock
                        Exit While
                    End If
                End SyncLock
                counted = counted + 1
                If counted > 1000 Then
                    counted = 0
                    If StartWaitingDateTime.AddMinutes(10) < Date.UtcNow Then
                        exceedsTimeOut = True
                        Exit While
                    End If
                End If
            End While
            ' Drops any history chart state left under this one-off GUID, whether or not a result
            ' arrived.
            SyncLock m_colHistoryChartLastPolled
                If m_colHistoryChartLastPolled.ContainsKey(ChartInstanceGUID) Then
                    m_colHistoryChartLastPolled.Remove(ChartInstanceGUID)
                End If
            End SyncLock
            SyncLock m_colHistoryChartInstanceGUIDs
                If m_colHistoryChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then
                    m_colHistoryChartInstanceGUIDs.Remove(ChartInstanceGUID)
                End If
            End SyncLock
            If exceedsTimeOut Then
                returnValue(0) = "Error"
                returnValue(1) = "Timeout"
                Return returnValue
            Else
                If ReturnedValue Is Nothing Then
                    returnValue(0) = "Error"
                    returnValue(1) = "Value returned was null."
                    Return returnValue
                Else
                    If ReturnedValue.GetLength(0) = 2 AndAlso CStr(ReturnedValue(0)) = "Error" Then
                        ' An early failure of localGetDataLoggingData posts {"Error", message}.
                        Return ReturnedValue
                    ElseIf ReturnedValue.GetLength(0) < 4 Then
                        returnValue(0) = "Error"
                        returnValue(1) = "Value array was an invalid length."
                        Return returnValue
                    Else
                        ' A value array with no stored field info is reported as an error rather
                        ' than returned incomplete.
                        If ReturnedFields Is Nothing Then
                            returnValue(0) = "Error"
                            returnValue(1) = "Field names data was not set."
                            Return returnValue
                        Else
                            ' ReDim without Preserve makes a fresh three-slot array. The success
                            ' shape is {"Success", value array, {UseDateAndTimeField, field
                            ' names}}.
                            ReDim returnValue(2)
                            returnValue(0) = "Success"
                            returnValue(1) = ReturnedValue
                            returnValue(2) = ReturnedFields
                            Return returnValue
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            returnValue(0) = "Error"
            returnValue(1) = "Exception: " & ex.Message
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Worker for a data logging read. Each failure posts {"Error", message} under the GUID only if
    ''' nothing is stored there yet, so the first outcome wins and the waiting
    ''' SecureGetDataLoggingData sees it. On success it stores the field info, registers the GUID as
    ''' awaited and issues the query; the data arrives later through SafeInvokeTrendDataEvent.
    ''' </summary>
    Friend Shared Sub localGetDataLoggingData(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal GroupName As String, ByVal StartDateTime As Date, ByVal EndDateTime As Date)
        Try
            If GroupName = "" Then
                SyncLock m_colGetDatabaseDataValues
                    If Not m_colGetDatabaseDataValues.ContainsKey(ChartInstanceGUID) Then
                        Dim returnValue(1) As Object
                        returnValue(0) = "Error"
                        returnValue(1) = "Group name is blank"
                        m_colGetDatabaseDataValues.Add(ChartInstanceGUID, returnValue)
                    End If
                End SyncLock
                Exit Sub
            End If

            Dim configDB As ClassDB = OASDataLog.DBs.GetDB(GroupName)
            If configDB Is Nothing Then
                SyncLock m_colGetDatabaseDataValues
                    If Not m_colGetDatabaseDataValues.ContainsKey(ChartInstanceGUID) Then
                        Dim returnValue(1) As Object
                        returnValue(0) = "Error"
                        returnValue(1) = "Data Logging Group does not exist"
                        m_colGetDatabaseDataValues.Add(ChartInstanceGUID, returnValue)
                    End If
                End SyncLock
                Exit Sub
            End If

            ' fields holds Group.Field paths for the query and fieldNames holds the bare names
            ' returned to the caller, in the same order.
            Dim fields As New List(Of String)
            Dim fieldNames As New List(Of String)

            ' The date/time field, when used, always comes first.
            If configDB.UseDateAndTimeField Then
                fields.Add(GroupName & "." & configDB.DateTimeFieldName)
                fieldNames.Add(configDB.DateTimeFieldName)
            End If
            ' Narrow groups are read as their tag-name and value columns, other groups as every
            ' configured field. Example: a wide group Line1 with date field Stamp and fields A and
            ' B gives paths {Line1.Stamp, Line1.A, Line1.B} and names {Stamp, A, B}.
            If configDB.IsNarrowType() Then
                fields.Add(GroupName & "." & configDB.DataChangeTagFieldName)
                fieldNames.Add(configDB.DataChangeTagFieldName)
                fields.Add(GroupName & "." & configDB.DataChangeValueFieldName)
                fieldNames.Add(configDB.DataChangeValueFieldName)
            Else
                For Each dbField As ClassDBField In configDB.DBFields
                    fields.Add(GroupName & "." & dbField.DBFieldName)
                    fieldNames.Add(dbField.DBFieldName)
                Next dbField
            End If
            ' This happens when the group has no date field and no fields configured.
            If fields.Count < 1 Then
                SyncLock m_colGetDatabaseDataValues
                    If Not m_colGetDatabaseDataValues.ContainsKey(ChartInstanceGUID) Then
                        Dim returnValue(1) As Object
                        returnValue(0) = "Error"
                        returnValue(1) = "No fields"
                        m_colGetDatabaseDataValues.Add(ChartInstanceGUID, returnValue)
                    End If
                End SyncLock
                Exit Sub
            End If

            ' The same array serves as both the history tags and the full paths, with all-zero
            ' statistic codes of matching length.
            Dim FullTagPaths() As String = fields.ToArray
            Dim StatProcessing(FullTagPaths.Length - 1) As Integer
            ' The check may remove fields the user cannot read. If none remain, the request fails
            ' with a security error.
            OASSecurity.Securities.CheckTrendHistoryTags(SecUserName, SecPasswordEncrypted, FullTagPaths, FullTagPaths, StatProcessing)
            If FullTagPaths Is Nothing OrElse FullTagPaths.GetLength(0) < 1 Then
                SyncLock m_colGetDatabaseDataValues
                    If Not m_colGetDatabaseDataValues.ContainsKey(ChartInstanceGUID) Then
                        Dim returnValue(1) As Object
                        returnValue(0) = "Error"
                        returnValue(1) = "Invalid Security Access for the Data Logging Group fields"
                        m_colGetDatabaseDataValues.Add(ChartInstanceGUID, returnValue)
                    End If
                End SyncLock
                Exit Sub
            End If


            ' Field info is stored before the query, so it is already present when the values
            ' arrive and SecureGetDataLoggingData reads both together.
            Dim ReturnFields(1) As Object
            ReturnFields(0) = configDB.UseDateAndTimeField
            ReturnFields(1) = fieldNames.ToArray

            SyncLock m_colGetDataLoggingDataFields
                If m_colGetDataLoggingDataFields.ContainsKey(ChartInstanceGUID) Then
                    m_colGetDataLoggingDataFields(ChartInstanceGUID) = ReturnFields
                Else
                    m_colGetDataLoggingDataFields.Add(ChartInstanceGUID, ReturnFields)
                End If
            End SyncLock

            ' Registering the GUID before the query is what routes the result into
            ' m_colGetDatabaseDataValues rather than a chart queue. Add throws on a GUID already
            ' present; that lands in the handler below, which posts an error.
            SyncLock m_colGetDatabaseDataGUIDs
                m_colGetDatabaseDataGUIDs.Add(ChartInstanceGUID, ChartInstanceGUID)
            End SyncLock

            ' Time frame, sample rate and matching index are zero. The final True is the same flag
            ' the return-all-data path passes.
            OASDataLog.DBs.HistoryChartData(ChartInstanceGUID, FullTagPaths, FullTagPaths, StatProcessing, StartDateTime, EndDateTime, 0, 0, 0, True)
        Catch ex As Exception
            ' Posts the exception only if no result is already stored for the GUID.
            SyncLock m_colGetDatabaseDataValues
                If Not m_colGetDatabaseDataValues.ContainsKey(ChartInstanceGUID) Then
                    Dim returnValue(1) As Object
                    returnValue(0) = "Error"
                    returnValue(1) = "Exception: " & ex.Message
                    m_colGetDatabaseDataValues.Add(ChartInstanceGUID, returnValue)
                End If
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' Delegates entirely to the data log. RequestHistoryWithJustTagNamesProcess uses it to pick a
    ''' sample rate for the resolved history names.
    ''' </summary>
    Friend Shared Function GetHistorySampleRate(ByVal HistoryTags() As String, ByVal TimeFrame As Double) As Double
        Return OASDataLog.DBs.GetHistorySampleRate(HistoryTags, TimeFrame)
    End Function

    ''' <summary>
    ''' Runs the string-dated history request now or queues it. Unlike SyncHistoryChartData, the
    ''' security check happens in the Process method rather than here, so a queued request carries
    ''' the credentials in slots 0 and 1.
    ''' </summary>
    Private Shared Sub localSyncHistoryChartDataWithStrings(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer, ByVal DateAndTimeAsLocal As Boolean, ByVal CallDirectly As Boolean)
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                localSyncHistoryChartDataWithStringsProcess(SecUserName, SecPasswordEncrypted, ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateTime, EndDateTime, TimeFrame, SampleRate, HistoryMatchingIndex, DateAndTimeAsLocal)
            Else
                ' Twelve slots, in the parameter order of
                ' localSyncHistoryChartDataWithStringsProcess.
                Dim Values(11) As Object
                Values(0) = SecUserName
                Values(1) = SecPasswordEncrypted
                Values(2) = ChartInstanceGUID
                Values(3) = HistoryTags
                Values(4) = FullTagPaths
                Values(5) = StatProcessing
                Values(6) = StartDateTime
                Values(7) = EndDateTime
                Values(8) = TimeFrame
                Values(9) = SampleRate
                Values(10) = HistoryMatchingIndex
                Values(11) = DateAndTimeAsLocal
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASDataLog.m_DBConfigQueue
                    OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("localSyncHistoryChartDataWithStrings", Values, ConfigRefValue))
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryChartDataWithStrings: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the tags, parses the two date strings and issues the history query with its last flag
    ''' False. It then prunes stale charts and registers or resets this chart's pens, exactly as
    ''' SyncHistoryChartDataProcess does. It differs from
    ''' localSyncHistoryChartDataReturnAllDataProcess only in that flag and in its error log text.
    ''' </summary>
    Friend Shared Sub localSyncHistoryChartDataWithStringsProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer, ByVal DateAndTimeAsLocal As Boolean)
        Try
            OASSecurity.Securities.CheckTrendHistoryTags(SecUserName, SecPasswordEncrypted, HistoryTags, FullTagPaths, StatProcessing)
            If HistoryTags Is Nothing Then Exit Sub
            If HistoryTags.GetLength(0) < 1 Then Exit Sub

            Dim dtStartDateTime As Date
            Dim dtEndDateTime As Date

            ' Date strings are parsed in the m/d/y hh:mm:ss format (en-US)
            Dim dtFormatProvider As IFormatProvider = New CultureInfo(&H409, True)
            Try
                ' Convert.ToDateTime() handles more formats than Date.Parse().
                ' ie Convert.ToDateTime("2007-04-15T12:05:31.905Z", styles)
                dtStartDateTime = Convert.ToDateTime(StartDateTime, dtFormatProvider)
                ' Both dates are parsed in one Try, so a bad end date abandons the request just as
                ' a bad start date does.
                dtEndDateTime = Convert.ToDateTime(EndDateTime, dtFormatProvider)
                ' Conversion happens only when the caller asked for local times and the server is
                ' not in UTC mode. ToLocalTime treats a parsed value that is not already Local as
                ' UTC: on a server at UTC-5, an unzoned 12:00 becomes 07:00. A string with a Z
                ' suffix already parses as Local and is left alone.
                If DateAndTimeAsLocal And Not ModuleCommon.TimeStampIsUTC Then
                    If dtStartDateTime.Kind <> DateTimeKind.Local Then dtStartDateTime = dtStartDateTime.ToLocalTime
                    If dtEndDateTime.Kind <> DateTimeKind.Local Then dtEndDateTime = dtEndDateTime.ToLocalTime
                End If
            Catch ex As Exception
                ' An unparsable date ends the request without logging. No query is issued and no
                ' pens are created, so polls for this GUID find no history pens.
                Exit Sub
            End Try
            ' False here is the only functional difference from the return-all-data variant, which
            ' passes True.
            OASDataLog.DBs.HistoryChartData(ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, dtStartDateTime, dtEndDateTime, TimeFrame, SampleRate, HistoryMatchingIndex, False)
            SyncLock m_colHistoryChartInstanceGUIDs
                SyncLock m_colHistoryChartLastPolled
                    Dim timeOutTime As Date = Date.UtcNow.AddMinutes(-10)
                    Dim itemsToRemove As New List(Of Object)
                    For Each keyValue As KeyValuePair(Of String, Object) In m_colHistoryChartLastPolled
                        If CDate(keyValue.Value) < timeOutTime Then itemsToRemove.Add(keyValue.Key)
                    Next keyValue
                    For Each key As String In itemsToRemove
                        If key <> "" Then
                            m_colHistoryChartLastPolled.Remove(key)
                            Try
                                m_colHistoryChartInstanceGUIDs.Remove(key)
                            Catch
                            End Try
                        End If
                    Next key
                    If m_colHistoryChartLastPolled.ContainsKey(ChartInstanceGUID) Then
                        m_colHistoryChartLastPolled(ChartInstanceGUID) = Date.UtcNow
                    Else
                        m_colHistoryChartLastPolled.Add(ChartInstanceGUID, Date.UtcNow)
                    End If

                    Dim pensHistory As ClassChartDataPensHistory = Nothing
                    If m_colHistoryChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then pensHistory = m_colHistoryChartInstanceGUIDs(ChartInstanceGUID)
                    If pensHistory Is Nothing Then
                        pensHistory = New ClassChartDataPensHistory
                        m_colHistoryChartInstanceGUIDs.Add(ChartInstanceGUID, pensHistory)
                    Else
                        pensHistory.Done = True
                    End If
                    pensHistory.SyncConnection = True
                    SyncLock pensHistory.queueSyncMessages
                        pensHistory.queueSyncMessages.Clear()
                    End SyncLock
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryChartDataWithStrings: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same routing as localSyncHistoryChartDataWithStrings, for the return-all-data variant. When
    ''' ReadDB transaction logging is on, the request is logged before routing.
    ''' </summary>
    Private Shared Sub localSyncHistoryChartDataReturnAllData(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer, ByVal DateAndTimeAsLocal As Boolean, ByVal CallDirectly As Boolean)
        Try
            If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB" & ChartInstanceGUID, "localSyncHistoryChartDataReturnAllData StartDateTime: " & StartDateTime & " EndDateTime: " & EndDateTime & " TimeFrame: " & TimeFrame.ToString & " SampleRate: " & SampleRate.ToString)
            If CallDirectly Or OASRuntime.m_Stopped Then
                localSyncHistoryChartDataReturnAllDataProcess(SecUserName, SecPasswordEncrypted, ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, StartDateTime, EndDateTime, TimeFrame, SampleRate, HistoryMatchingIndex, DateAndTimeAsLocal)
            Else
                ' Twelve slots, in the parameter order of
                ' localSyncHistoryChartDataReturnAllDataProcess.
                Dim Values(11) As Object
                Values(0) = SecUserName
                Values(1) = SecPasswordEncrypted
                Values(2) = ChartInstanceGUID
                Values(3) = HistoryTags
                Values(4) = FullTagPaths
                Values(5) = StatProcessing
                Values(6) = StartDateTime
                Values(7) = EndDateTime
                Values(8) = TimeFrame
                Values(9) = SampleRate
                Values(10) = HistoryMatchingIndex
                Values(11) = DateAndTimeAsLocal
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASDataLog.m_DBConfigQueue
                    OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("localSyncHistoryChartDataReturnAllData", Values, ConfigRefValue))
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryChartDataReturnAllData: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same steps as localSyncHistoryChartDataWithStringsProcess, except that the history query is
    ''' issued with its last flag True.
    ''' </summary>
    Friend Shared Sub localSyncHistoryChartDataReturnAllDataProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal HistoryTags() As String, ByVal FullTagPaths() As String, ByVal StatProcessing() As Integer, ByVal StartDateTime As String, ByVal EndDateTime As String, ByVal TimeFrame As Double, ByVal SampleRate As Double, ByVal HistoryMatchingIndex As Integer, ByVal DateAndTimeAsLocal As Boolean)
        Try
            OASSecurity.Securities.CheckTrendHistoryTags(SecUserName, SecPasswordEncrypted, HistoryTags, FullTagPaths, StatProcessing)
            If HistoryTags Is Nothing Then Exit Sub
            If HistoryTags.GetLength(0) < 1 Then Exit Sub

            Dim dtStartDateTime As Date
            Dim dtEndDateTime As Date

            ' Date strings are parsed in the m/d/y hh:mm:ss format (en-US)
            Dim dtFormatProvider As IFormatProvider = New CultureInfo(&H409, True)
            Try
                ' Convert.ToDateTime() handles more formats than Date.Parse().
                ' ie Convert.ToDateTime("2007-04-15T12:05:31.905Z", styles)
                dtStartDateTime = Convert.ToDateTime(StartDateTime, dtFormatProvider)
                dtEndDateTime = Convert.ToDateTime(EndDateTime, dtFormatProvider)
                ' Same local-time rule as the string variant: conversion happens only when
                ' DateAndTimeAsLocal is set and the server is not in UTC mode, and non-Local
                ' values are treated as UTC.
                If DateAndTimeAsLocal And Not ModuleCommon.TimeStampIsUTC Then
                    If dtStartDateTime.Kind <> DateTimeKind.Local Then dtStartDateTime = dtStartDateTime.ToLocalTime
                    If dtEndDateTime.Kind <> DateTimeKind.Local Then dtEndDateTime = dtEndDateTime.ToLocalTime
                End If
            Catch ex As Exception
                ' A parse failure abandons the request without logging and without registering the
                ' chart.
                Exit Sub
            End Try

            OASDataLog.DBs.HistoryChartData(ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, dtStartDateTime, dtEndDateTime, TimeFrame, SampleRate, HistoryMatchingIndex, True)
            ' Prune, stamp and register as in the other Process methods: Done is set on reused
            ' pens and the queue is cleared.
            SyncLock m_colHistoryChartInstanceGUIDs
                SyncLock m_colHistoryChartLastPolled
                    Dim timeOutTime As Date = Date.UtcNow.AddMinutes(-10)
                    Dim itemsToRemove As New List(Of Object)
                    For Each keyValue As KeyValuePair(Of String, Object) In m_colHistoryChartLastPolled
                        If CDate(keyValue.Value) < timeOutTime Then itemsToRemove.Add(keyValue.Key)
                    Next keyValue
                    For Each key As String In itemsToRemove
                        If key <> "" Then
                            m_colHistoryChartLastPolled.Remove(key)
                            Try
                                m_colHistoryChartInstanceGUIDs.Remove(key)
                            Catch
                            End Try
                        End If
                    Next key
                    If m_colHistoryChartLastPolled.ContainsKey(ChartInstanceGUID) Then
                        m_colHistoryChartLastPolled(ChartInstanceGUID) = Date.UtcNow
                    Else
                        m_colHistoryChartLastPolled.Add(ChartInstanceGUID, Date.UtcNow)
                    End If

                    Dim pensHistory As ClassChartDataPensHistory = Nothing
                    If m_colHistoryChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then pensHistory = m_colHistoryChartInstanceGUIDs(ChartInstanceGUID)
                    If pensHistory Is Nothing Then
                        pensHistory = New ClassChartDataPensHistory
                        m_colHistoryChartInstanceGUIDs.Add(ChartInstanceGUID, pensHistory)
                    Else
                        pensHistory.Done = True
                    End If
                    pensHistory.SyncConnection = True
                    SyncLock pensHistory.queueSyncMessages
                        pensHistory.queueSyncMessages.Clear()
                    End SyncLock
                End SyncLock
            End SyncLock
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localSyncHistoryChartDataReturnAllData: Main Exception: " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Runs a custom-field history request now or queues it. Value is an opaque Object array that
    ''' HistoryChartDataWithCustomFieldsProcess decodes.
    ''' </summary>
    Friend Shared Sub HistoryChartDataWithCustomFields(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Value As Object, ByVal CallDirectly As Boolean)
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                HistoryChartDataWithCustomFieldsProcess(SecUserName, SecPasswordEncrypted, Value)
            Else
                Dim Values(2) As Object
                Values(0) = SecUserName
                Values(1) = SecPasswordEncrypted
                Values(2) = Value
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASDataLog.m_DBConfigQueue
                    OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("HistoryChartDataWithCustomFields", Values, ConfigRefValue))
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: HistoryChartDataWithCustomFields: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unpacks the request array, checks the tags and issues the custom-field query, then prunes
    ''' and registers the chart as the other Process methods do. Layout: 0 version, 1 GUID, 2
    ''' history tags, 3 full tag paths, 4 statistic codes, 5 sort field, 6 time frame, 7 chart size.
    ''' Version 2 and above add 8 DistinctOn and 9 a flag for additional fields, so version 1 arrays
    ''' need only eight entries.
    ''' </summary>
    Friend Shared Sub HistoryChartDataWithCustomFieldsProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal Value As Object)
        Try
            Dim values() As Object = CType(Value, Object())
            ' A Value that is not an Object array throws on the cast and is logged. Nothing exits
            ' quietly.
            If values Is Nothing Then Exit Sub
            Dim version As Integer = CInt(values(0))
            Dim ChartInstanceGUID As String = CStr(values(1))
            Dim HistoryTags() As String = CType(values(2), String())
            Dim FullTagPaths() As String = CType(values(3), String())
            Dim StatProcessing() As Integer = CType(values(4), Integer())
            Dim SortField As String = CStr(values(5))
            Dim TimeFrame As Double = CDbl(values(6))
            Dim ChartSize As Integer = CInt(values(7))

            Dim DistinctOn As Boolean
            ' Version 1 arrays have no slot 8, so DistinctOn is False for them.
            If version < 2 Then DistinctOn = False Else DistinctOn = CBool(values(8))
            Dim AdditionalFieldsToRetrieve As Boolean
            If version >= 2 Then AdditionalFieldsToRetrieve = CBool(values(9))

            OASSecurity.Securities.CheckTrendHistoryTags(SecUserName, SecPasswordEncrypted, HistoryTags, FullTagPaths, StatProcessing)
            If HistoryTags Is Nothing Then Exit Sub
            If HistoryTags.GetLength(0) < 1 Then Exit Sub

            ' The query is issued before the chart is registered, the same order the other Process
            ' methods use.
            OASDataLog.DBs.HistoryChartDataWithCustomFields(ChartInstanceGUID, HistoryTags, FullTagPaths, StatProcessing, SortField, TimeFrame, ChartSize, DistinctOn)

            SyncLock m_colHistoryChartInstanceGUIDs
                SyncLock m_colHistoryChartLastPolled
                    ' Using m_colHistoryChartLastPolled to delete abandoned charts
                    Dim timeOutTime As Date = Date.UtcNow.AddMinutes(-10)
                    Dim itemsToRemove As New List(Of Object)
                    For Each keyValue As KeyValuePair(Of String, Object) In m_colHistoryChartLastPolled
                        If CDate(keyValue.Value) < timeOutTime Then itemsToRemove.Add(keyValue.Key)

                    Next keyValue
                    For Each key As String In itemsToRemove
                        If key <> "" Then
                            m_colHistoryChartLastPolled.Remove(key)
                            Try
                                m_colHistoryChartInstanceGUIDs.Remove(key)
                            Catch
                            End Try
                        End If
                    Next key
                    If m_colHistoryChartLastPolled.ContainsKey(ChartInstanceGUID) Then
                        m_colHistoryChartLastPolled(ChartInstanceGUID) = Date.UtcNow
                    Else
                        m_colHistoryChartLastPolled.Add(ChartInstanceGUID, Date.UtcNow)
                    End If
                    Dim pensHistory As ClassChartDataPensHistory = Nothing
                    If m_colHistoryChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then pensHistory = m_colHistoryChartInstanceGUIDs(ChartInstanceGUID)
                    If pensHistory Is Nothing Then
                        pensHistory = New ClassChartDataPensHistory
                        m_colHistoryChartInstanceGUIDs.Add(ChartInstanceGUID, pensHistory)
                    Else
                        pensHistory.Done = True
                    End If
                    pensHistory.SyncConnection = True
                    SyncLock pensHistory.queueSyncMessages
                        pensHistory.queueSyncMessages.Clear()
                    End SyncLock
                End SyncLock
            End SyncLock

        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: HistoryChartDataWithCustomFields: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs a one-off query against a database described entirely in the request (type, server,
    ''' credentials, catalog) and blocks until the rows come back. Returns {"Success", DataTable} or
    ''' {"Error", message}, or Nothing when no tags pass the security check. The request becomes a
    ''' positional Object array placed on ReadDBQueue_45 or ReadDBQueue_Local. The answer is read
    ''' from m_colGetDatabaseDataValues under the GUID registered in m_colGetDatabaseDataGUIDs.
    ''' </summary>
    Friend Shared Function GetDatabaseData(ByVal RequestValues() As Object) As Object()
        Try
            Dim returnValues(1) As Object
            ' The license check comes before any request field is read.
            If Not OASLicense.AtLeastOneProductLicensed Then
                returnValues(0) = "Error"
                returnValues(1) = OEMSettings.OEM_Product_Name & " license does not permit this call.  Please contact " & OEMSettings.OEM_Support_Email & " to update the license."
                Return returnValues
            End If
            ' Request layout: 0 index, 1 user, 2 encrypted password, 3 GUID, 4 database type name,
            ' 5 server (optionally host:port), 6 login, 7 database password, 8 integrated
            ' security, 9 data source, 10 catalog, 11 history tags, 12 first field, 13 second
            ' field, 14 one data type name per field.
            Dim DBIndex As Integer = CInt(RequestValues(0))
            Dim SecUserName As String = CStr(RequestValues(1))
            Dim SecPasswordEncrypted As String = CStr(RequestValues(2))
            Dim ChartInstanceGUID As String = CStr(RequestValues(3))
            Dim ConfigDBTypeString As String = CStr(RequestValues(4))
            Dim ConfigDBTypeEnum As DBProviderTypes
            ' An unrecognised type name leaves ConfigDBTypeEnum at the enum's zero value.
            ' InfluxDB_V2 maps to the same member as InfluxDB; the InfluxDataBase flag below is
            ' what tells them apart.
            Select Case ConfigDBTypeString
                Case "SQLServer"
                    ConfigDBTypeEnum = DBProviderTypes.SQLServer
                Case "MSAccess"
                    ConfigDBTypeEnum = DBProviderTypes.MSAccess

                Case "Oracle"
                    ConfigDBTypeEnum = DBProviderTypes.Oracle
                Case "mySQL"
                    ConfigDBTypeEnum = DBProviderTypes.mySQL
                Case "MongoDB"
                    ConfigDBTypeEnum = DBProviderTypes.MongoDB
                Case "Cassandra"
                    ConfigDBTypeEnum = DBProviderTypes.Cassandra
                Case "PostgreSQL"
                    ConfigDBTypeEnum = DBProviderTypes.PostgreSQL
                Case "MariaDB"
                    ConfigDBTypeEnum = DBProviderTypes.MariaDB
                Case "SQLite"
                    ConfigDBTypeEnum = DBProviderTypes.SQLite
                Case "InfluxDB"
                    ConfigDBTypeEnum = DBProviderTypes.InfluxDB
                Case "Redshift"
                    ConfigDBTypeEnum = DBProviderTypes.Redshift
                Case "Firebase"
                    ConfigDBTypeEnum = DBProviderTypes.Firebase
                Case "InfluxDB_V2"
                    ConfigDBTypeEnum = DBProviderTypes.InfluxDB
                Case "SQLServerDesktop_MDSE", "SQLServerMDSE", "SQL_x_Server_x_MDSE"
                    ConfigDBTypeEnum = DBProviderTypes.SQLServerDesktop_MDSE
                Case "ODBC"
                    ConfigDBTypeEnum = DBProviderTypes.ODBC
            End Select
            Dim InfluxDataBase As Boolean = ConfigDBTypeString = "InfluxDB_V2"
            Dim serverName2 As String = CStr(RequestValues(5)) ' DBServerName
            Dim loginName As String = CStr(RequestValues(6)) ' DBLoginName
            Dim password As String = CStr(RequestValues(7))
            Dim UseIntegratedSecurity As Boolean = CBool(RequestValues(8))
            Dim DBDataSource As String = CStr(RequestValues(9))
            Dim DBCatalog As String = CStr(RequestValues(10))
            ' With neither a data source nor a catalog given, integrated security is forced on
            ' whatever the request said.
            If DBDataSource = "" And DBCatalog = "" Then UseIntegratedSecurity = True
            Dim HistoryTags() As String = CType(RequestValues(11), String())
            Dim FirstField As String = CStr(RequestValues(12))
            Dim SecondField As String = CStr(RequestValues(13))
            Dim StatProcessing() As String = CType(RequestValues(14), String())
            ' Type names become numeric codes, one per entry of slot 14. A name not listed keeps
            ' 0, the same code as DoubleFloatData.
            Dim HistoryFieldTypes(StatProcessing.GetLength(0) - 1) As Integer
            Dim HistoryFieldsValid As Boolean = True
            ' The security check below works on a copy of the names and an all-zero type array,
            ' and may shrink HistoryTags. HistoryFieldTypes is not passed to it.
            Dim HistoryFieldsWithNoBrackets(HistoryTags.GetLength(0) - 1) As String
            HistoryTags.CopyTo(HistoryFieldsWithNoBrackets, 0)
            Dim FieldTypes(HistoryTags.GetLength(0) - 1) As Integer
            ' A second field that is neither empty nor DoNotUse turns on the Date/Time column: the
            ' table gets a leading Date column, and each row keeps its first returned element.
            Dim AddLastValueLine As Boolean = (SecondField <> "") And (SecondField <> "DoNotUse")
            For StatProcessingIndex As Integer = 0 To StatProcessing.GetLength(0) - 1
                Select Case StatProcessing(StatProcessingIndex)
                    Case "BooleanData"
                        HistoryFieldTypes(StatProcessingIndex) = 1
                    Case "DateTimeData"
                        HistoryFieldTypes(StatProcessingIndex) = 4
                    Case "DoubleFloatData"
                        HistoryFieldTypes(StatProcessingIndex) = 0
                    Case "IntegerData"
                        HistoryFieldTypes(StatProcessingIndex) = 2
                    Case "LongInteger"
                        HistoryFieldTypes(StatProcessingIndex) = 6
                    Case "SByteInteger"
                        HistoryFieldTypes(StatProcessingIndex) = 8
                    Case "ShortInteger"
                        HistoryFieldTypes(StatProcessingIndex) = 7
                    Case "SingleFloatData"
                        HistoryFieldTypes(StatProcessingIndex) = 5
                    Case "StringData"
                        HistoryFieldTypes(StatProcessingIndex) = 3
                    Case "NChar"
                        HistoryFieldTypes(StatProcessingIndex) = 9
                    Case "Varchar"
                        HistoryFieldTypes(StatProcessingIndex) = 10
                    Case "NVarchar"
                        HistoryFieldTypes(StatProcessingIndex) = 11
                End Select
            Next StatProcessingIndex
            ' This removes any invalid fields out of the list
            OASSecurity.Securities.CheckTrendHistoryTags(SecUserName, SecPasswordEncrypted, HistoryTags, HistoryFieldsWithNoBrackets, FieldTypes)
            If HistoryTags Is Nothing Then
                Return Nothing
            Else
                If HistoryTags.GetLength(0) < 1 Then
                    Return Nothing
                Else
                    ' Registered before anything is queued, so the broadcast result is routed into
                    ' m_colGetDatabaseDataValues. Add throws on a reused GUID; that goes to the
                    ' outer handler, which logs and returns Nothing.
                    SyncLock m_colGetDatabaseDataGUIDs
                        m_colGetDatabaseDataGUIDs.Add(ChartInstanceGUID, ChartInstanceGUID)
                    End SyncLock
                    Dim currentclientid As String = ChartInstanceGUID
                    Dim SampleRate As Double = 0
                    Dim HistoryMatchingIndex As Double = 0
                    Dim ConfigDBPort As Integer
                    Try
                        ' The format version sets the array size and marker. Firebase or
                        ' InfluxDB_V2 use the extended 63-slot form (marker 13). A server
                        ' containing a colon uses 46 slots (marker 5) with the port in slot 45;
                        ' otherwise 42 slots (marker 3). Example: server db01:5432 gives host
                        ' db01, port 5432, slot 0 = 5 and slot 45 = 5432. A non-numeric port
                        ' throws and is handled below.
                        Dim communicationVersion As Integer = 41
                        Dim ExtendedFormat As Boolean = ConfigDBTypeEnum = DBProviderTypes.Firebase OrElse InfluxDataBase
                        If ExtendedFormat Then
                            communicationVersion = 62
                        ElseIf serverName2.Contains(":") Then
                            communicationVersion = 45
                            ' Only the first two parts of the split are used, so anything after a
                            ' second colon is ignored.
                            Dim serverAddressArray() As String = serverName2.Split(":")
                            serverName2 = serverAddressArray(0)
                            ConfigDBPort = Convert.ToInt32(serverAddressArray(1))
                        End If

                        ' Slots are positional. 2 and 3 carry the GUID, 4 the second field, 11 to
                        ' 14 the name and type arrays, 26 to 32 the provider code and connection
                        ' details, 34 the first field, and 36 and 37 the matching index and sample
                        ' rate (both zero).
                        Dim historyObjects(communicationVersion) As Object
                        If ExtendedFormat Then
                            historyObjects(0) = 13
                        Else
                            If communicationVersion > 41 Then
                                historyObjects(0) = 5
                            Else
                                historyObjects(0) = 3
                            End If
                        End If
                        historyObjects(1) = 2
                        historyObjects(2) = currentclientid
                        historyObjects(3) = ChartInstanceGUID
                        historyObjects(4) = SecondField
                        historyObjects(5) = False
                        historyObjects(6) = ""
                        historyObjects(7) = False
                        historyObjects(8) = ""
                        historyObjects(9) = False
                        historyObjects(10) = ""
                        historyObjects(11) = HistoryTags
                        historyObjects(12) = HistoryFieldTypes
                        historyObjects(13) = HistoryFieldsWithNoBrackets
                        historyObjects(14) = FieldTypes
                        historyObjects(15) = False
                        historyObjects(16) = ""
                        historyObjects(17) = ""

                        historyObjects(18) = False
                        historyObjects(19) = False
                        historyObjects(20) = False
                        historyObjects(21) = False
                        historyObjects(22) = False
                        historyObjects(23) = False
                        historyObjects(24) = ","
                        historyObjects(25) = True
                        historyObjects(26) = CInt(ConfigDBTypeEnum)
                        historyObjects(27) = serverName2
                        historyObjects(28) = loginName
                        historyObjects(29) = password
                        historyObjects(30) = UseIntegratedSecurity
                        historyObjects(31) = DBDataSource
                        historyObjects(32) = DBCatalog
                        historyObjects(33) = 1
                        historyObjects(34) = FirstField
                        historyObjects(35) = True
                        historyObjects(36) = HistoryMatchingIndex
                        historyObjects(37) = SampleRate
                        historyObjects(38) = HistoryFieldsValid
                        historyObjects(39) = False
                        historyObjects(40) = "Time"
                        historyObjects(41) = "csv"
                        ' The extended form carries the server in slot 48. For InfluxDB_V2 the
                        ' catalog goes in 52 and the data source in 55; otherwise the catalog goes
                        ' in 49. Slot 62 is V2 or V1. Slots 31 and 32 are blanked, so data source
                        ' and catalog travel only in the extended slots.
                        If ExtendedFormat Then
                            historyObjects(42) = 0
                            historyObjects(43) = 0
                            historyObjects(44) = 0
                            historyObjects(45) = 0
                            historyObjects(46) = False
                            historyObjects(47) = ""
                            historyObjects(48) = serverName2
                            historyObjects(49) = If(InfluxDataBase, "", DBCatalog)
                            historyObjects(50) = ""
                            historyObjects(51) = ""
                            historyObjects(52) = If(InfluxDataBase, DBCatalog, "")
                            historyObjects(53) = False
                            historyObjects(54) = False
                            historyObjects(55) = If(InfluxDataBase, DBDataSource, "")
                            historyObjects(56) = False
                            historyObjects(57) = False
                            historyObjects(58) = ""
                            historyObjects(59) = ""
                            historyObjects(60) = 0
                            historyObjects(61) = False
                            historyObjects(62) = If(InfluxDataBase, "V2", "V1")
                            historyObjects(31) = ""
                            historyObjects(32) = ""
                        ElseIf communicationVersion > 41 Then
                            historyObjects(45) = ConfigDBPort
                        End If

                        ' And binds tighter than Or here, so the test reads (Oracle And
                        ' UseOracle45Routines_ReadDB) Or MongoDB Or Cassandra ... Or Firebase, and
                        ' those types go to ReadDBQueue_45. Any other type except MSAccess, MSMQ
                        ' and ODBC, including Oracle with the flag off, goes to ReadDBQueue_Local.
                        ' This method does not queue the three excluded types. For them, the wait
                        ' below ends either when some other path stores a result or at the
                        ' timeout.
                        If ConfigDBTypeEnum = DBProviderTypes.Oracle And UseOracle45Routines_ReadDB Or ConfigDBTypeEnum = DBProviderTypes.MongoDB Or ConfigDBTypeEnum = DBProviderTypes.Cassandra Or ConfigDBTypeEnum = DBProviderTypes.PostgreSQL Or ConfigDBTypeEnum = DBProviderTypes.MariaDB Or ConfigDBTypeEnum = DBProviderTypes.SQLite Or ConfigDBTypeEnum = DBProviderTypes.InfluxDB Or ConfigDBTypeEnum = DBProviderTypes.Redshift Or ConfigDBTypeEnum = DBProviderTypes.Firebase Then
                            ModuleCommon.ReadDBQueue_45.Enqueue(historyObjects)
                            ModuleCommon.ReadDBToBeSent_45 = True
                        ElseIf Not (ConfigDBTypeEnum = DBProviderTypes.MSAccess Or ConfigDBTypeEnum = DBProviderTypes.MSMQ Or ConfigDBTypeEnum = DBProviderTypes.ODBC) Then
                            ModuleCommon.ReadDBQueue_Local.Enqueue(historyObjects)
                            ModuleCommon.ReadDBToBeSent_Local = True
                        End If
                        ' Logs the recovery of error 003 once, after a previous failure to queue.
                        If m_SystemErrorHistoryTrend3 Then
                            m_SystemErrorHistoryTrend3 = False
                            OASLogs.LogSystemError(0, False, "History", "Data", "003", 3, "GetDatabaseData: Adding history", False, False, "")
                        End If
                    Catch ex As Exception
                        ' A failure here is logged and latched, but the method still goes on to
                        ' wait, so the caller gets the timeout error unless a result is stored for
                        ' the GUID.
                        OASLogs.LogSystemErrorWithStack(0, True, "History", "Data", "003", 3, "GetDatabaseData: Error adding history Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                        m_SystemErrorHistoryTrend3 = True
                    End Try
                    ' Same polling as SecureGetDataLoggingData: 100 ms sleeps, with the ten-minute
                    ' limit checked every 1001 polls.
                    Dim StartWaitingDateTime As Date = Date.UtcNow
                    Dim counted As Integer = 0
                    Dim ReturnedValue() As Object = Nothing
                    Dim exceedsTimeOut As Boolean = False
                    Dim complete As Boolean = False
                    While Not complete
                        Threading.Thread.Sleep(100)
                        SyncLock m_colGetDatabaseDataValues
                            If m_colGetDatabaseDataValues.ContainsKey(ChartInstanceGUID) Then
                                ReturnedValue = CType(m_colGetDatabaseDataValues(ChartInstanceGUID), Object())
                                m_colGetDatabaseDataValues.Remove(ChartInstanceGUID)
                                Exit While
                            End If
                        End SyncLock
                        counted = counted + 1
                        If counted > 1000 Then
                            counted = 0
                            If StartWaitingDateTime.AddMinutes(10) < Date.UtcNow Then
                                exceedsTimeOut = True
                                Exit While
                            End If
                        End If
                    End While
                    ' Clears any history chart state left under this one-off GUID.
                    SyncLock m_colHistoryChartLastPolled
                        If m_colHistoryChartLastPolled.ContainsKey(ChartInstanceGUID) Then
                            m_colHistoryChartLastPolled.Remove(ChartInstanceGUID)
                        End If
                    End SyncLock
                    SyncLock m_colHistoryChartInstanceGUIDs
                        If m_colHistoryChartInstanceGUIDs.ContainsKey(ChartInstanceGUID) Then
                            m_colHistoryChartInstanceGUIDs.Remove(ChartInstanceGUID)
                        End If
                    End SyncLock
                    Dim ReturnTable As New DataTable
                    If exceedsTimeOut Then
                        returnValues(0) = "Error"
                        returnValues(1) = "Timeout - The datatbase did not return data within 10 minutes."
                        Return returnValues
                    Else
                        If ReturnedValue Is Nothing Then
                            returnValues(0) = "Error"
                            returnValues(1) = "Value returned was null."
                            Return returnValues
                        Else
                            ' A reply shorter than four elements is rejected before the row and
                            ' column counts are read.
                            If ReturnedValue.GetLength(0) < 4 Then
                                returnValues(0) = "Error"
                                returnValues(1) = "Value array was an invalid length."
                                Return returnValues
                            Else
                                ' Slot 3 holds the row count and slot 4 the column count of the
                                ' returned grid.
                                Dim NumberOfRows As Integer = CInt(ReturnedValue(3))
                                Dim NumberOfColumns As Integer = CInt(ReturnedValue(4))
                                If AddLastValueLine Then
                                    Dim DateTimeColumn As New DataColumn("Date/Time", GetType(Date))
                                    ReturnTable.Columns.Add(DateTimeColumn)
                                End If
                                Dim HColum As Integer
                                ' One Object column per history tag that survived the security
                                ' check, named after the tag and allowing nulls.
                                For HColum = 0 To HistoryTags.GetLength(0) - 1
                                    Dim newColumn As New DataColumn(HistoryTags(HColum), GetType(Object))
                                    ReturnTable.Columns.Add(newColumn)
                                    ReturnTable.Columns(HistoryTags(HColum)).AllowDBNull = True
                                Next HColum
                                ' BeginLoadData suspends notifications, index maintenance and
                                ' constraints while rows are added; EndLoadData restores them.
                                ReturnTable.BeginLoadData()
                                ' Data starts after 12 header slots plus three per column, and
                                ' each returned row is NumberOfColumns + 1 wide. Without the
                                ' Date/Time column, the first element of each row is skipped.
                                ' Example with 2 columns and 2 rows: the start is 18. With the
                                ' Date/Time column, row 0 reads 18 to 20 and row 1 reads 21 to 23.
                                ' Without it, row 0 reads 19 and 20 and row 1 reads 22 and 23.
                                Dim referenceNumber As Integer = 12 + NumberOfColumns * 3
                                Dim colummTo As Integer = NumberOfColumns
                                Dim colummFrom As Integer = 0
                                If Not AddLastValueLine Then
                                    colummTo = colummTo - 1
                                    colummFrom = 1
                                End If
                                Dim Row As Integer
                                Dim Col As Integer
                                For Row = 0 To NumberOfRows - 1
                                    Dim newRow(colummTo) As Object
                                    For Col = 0 To colummTo
                                        newRow(Col) = ReturnedValue(referenceNumber + Row * (NumberOfColumns + 1) + Col + colummFrom)
                                    Next Col
                                    ReturnTable.Rows.Add(newRow)
                                Next Row
                                ReturnTable.EndLoadData()
                                ' Logs the recovery of error 004 once, after a previous failure.
                                If m_SystemErrorHistoryTrend4 Then
                                    m_SystemErrorHistoryTrend4 = False
                                    OASLogs.LogSystemError(0, False, "History", "Data", "004", 4, "GetDatabaseData: OK", False, False, "")
                                End If
                                returnValues(0) = "Success"
                                returnValues(1) = ReturnTable
                                Return returnValues
                            End If
                        End If
                    End If


                End If
            End If
        Catch ex As Exception
            ' After logging and latching error 004, the function reaches its end without a Return,
            ' so the caller receives Nothing.
            OASLogs.LogSystemErrorWithStack(0, True, "History", "Data", "004", 4, "GetDatabaseData: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorHistoryTrend4 = True
        End Try
    End Function

    ''' <summary>
    ''' Checks that the user holds the GetHistoryTagNames right, then returns one logging group's
    ''' field list from localGetHistoryTagNames. Failures come back as a two-element {"Error",
    ''' message}, with the validation message appended after a blank line.
    ''' </summary>
    Friend Shared Function SecureGetHistoryTagNames(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal DBName As String, ByVal CallDirectly As Boolean) As String()
        Dim returnValue(1) As String
        Try
            Dim ErrorMessage As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetHistoryTagNames", ErrorMessage, False) Then
                returnValue(0) = "Error"
                returnValue(1) = "Invalid Security Access for Obtaining History Tag Names" & vbCrLf & vbCrLf & ErrorMessage
                Return returnValue
            End If
            Return localGetHistoryTagNames(DBName, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetHistoryTagNames: Main Exception: " & ex.Message)
            returnValue(0) = "Error"
            returnValue(1) = "Error Obtaining History Tag Names"
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Same permission check as SecureGetHistoryTagNames, then lists every Group.Field whose tags
    ''' include TagName.
    ''' </summary>
    Friend Shared Function SecureGetHistoryTagNamesFromTagName(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagName As String, ByVal CallDirectly As Boolean) As String()
        Dim returnValue(1) As String
        Try
            Dim ErrorMessage As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "GetHistoryTagNames", ErrorMessage, False) Then
                returnValue(0) = "Error"
                returnValue(1) = "Invalid Security Access for Obtaining History Tag Names" & vbCrLf & vbCrLf & ErrorMessage
                Return returnValue
            End If
            Return localGetHistoryTagNamesFromTagName(TagName, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureGetHistoryTagNamesFromTagName: Main Exception: " & ex.Message)
            returnValue(0) = "Error"
            returnValue(1) = "Error Obtaining History Tag Names"
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Runs a history request given only tag paths, now or through the queue. The Process method
    ''' first resolves the paths to logging fields.
    ''' </summary>
    Friend Shared Sub RequestHistoryWithJustTagNames(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal FullTagPaths() As String, ByVal HistoryStartDate As Date, ByVal HistoryEndDate As Date, ByVal HistoryMatchingIndex As Integer, ByVal UseHistoryTags As Boolean, ByVal ReturnAllDataWithTimes As Boolean, ByVal HistoryStatProcessing() As Integer, ByVal CallDirectly As Boolean)
        Try
            If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB", "RequestHistoryWithJustTagNames")
            If CallDirectly Or OASRuntime.m_Stopped Then
                RequestHistoryWithJustTagNamesProcess(SecUserName, SecPasswordEncrypted, ChartInstanceGUID, FullTagPaths, HistoryStartDate, HistoryEndDate, HistoryMatchingIndex, UseHistoryTags, ReturnAllDataWithTimes, HistoryStatProcessing)
            Else
                ' Ten slots, in the parameter order of RequestHistoryWithJustTagNamesProcess.
                Dim Values(9) As Object
                Values(0) = SecUserName
                Values(1) = SecPasswordEncrypted
                Values(2) = ChartInstanceGUID
                Values(3) = FullTagPaths
                Values(4) = HistoryStartDate
                Values(5) = HistoryEndDate
                Values(6) = HistoryMatchingIndex
                Values(7) = UseHistoryTags
                Values(8) = ReturnAllDataWithTimes
                Values(9) = HistoryStatProcessing
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASDataLog.m_DBConfigQueue
                    OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("RequestHistoryWithJustTagNames", Values, ConfigRefValue))
                End SyncLock
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RequestHistoryWithJustTagNames: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Turns plain tag paths into Group.Field history names, then issues a normal history request.
    ''' For each path it chooses one name, or an empty placeholder that keeps the result aligned
    ''' with FullTagPaths. It then looks up the sample rate for the whole set and turns the dates
    ''' into strings for the return-all-data or string-dated Process method. A trace of the
    ''' resolution is built along the way and written to the ReadDB log at the end when that logging
    ''' is on.
    ''' </summary>
    Friend Shared Sub RequestHistoryWithJustTagNamesProcess(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal ChartInstanceGUID As String, ByVal FullTagPaths() As String, ByVal HistoryStartDate As Date, ByVal HistoryEndDate As Date, ByVal HistoryMatchingIndex As Integer, ByVal UseHistoryTags As Boolean, ByVal ReturnAllDataWithTimes As Boolean, ByVal HistoryStatProcessing() As Integer)
        Try
            Dim sb As New StringBuilder
            If OASLogs.m_LogTransactionsReadDB Then
                sb.AppendLine("RequestHistoryWithJustTagNamesProcess:")
                sb.AppendLine("  HistoryStartDate: " & HistoryStartDate.ToShortDateString & " " & HistoryStartDate.ToShortTimeString)
                sb.AppendLine("  HistoryEndDate: " & HistoryEndDate.ToShortDateString & " " & HistoryEndDate.ToShortTimeString)
            End If

            Dim DBNames() As String = Array.Empty(Of String)()
            Dim dbName As String
            Dim field As ClassDBField
            Dim tagNamesForHistory As New List(Of String)
            Dim strTagPathArray() As String
            Dim deviceName As String
            Dim remoteSCADAHost As String
            Dim TagName As String
            Dim counter As Integer
            Dim speed1 As Double
            Dim keys_Data = New List(Of Object)
            Dim values_GroupName = New List(Of Object)
            Dim values_DoubleData = New List(Of Object)

            Try
                DBNames = OASDataLog.DBs.GetDBNames()
                Dim VariousFtyp As Integer
                For VariousFtyp = 0 To FullTagPaths.GetLength(0) - 1
                    keys_Data.Clear()
                    values_DoubleData.Clear()
                    ' Splits the full path into network node, remote SCADA host and local tag
                    ' name; TagName is the local part used below.
                    ModuleCommon_Utils.GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(FullTagPaths(VariousFtyp), deviceName, remoteSCADAHost, TagName)
                    values_GroupName.Clear()
                    ' With history tags, the local name must already be Group.Field with exactly
                    ' two dot-separated parts; a name with more or fewer dots yields no candidate.
                    ' The group must exist, but the field name is not checked.
                    If UseHistoryTags Then
                        If OASLogs.m_LogTransactionsReadDB Then sb.AppendLine("  Using History Tags:")
                        strTagPathArray = TagName.Split(".")
                        If strTagPathArray.GetLength(0) = 2 Then
                            Dim dbNameStr As String = strTagPathArray(0)
                            Dim FieldName As String = strTagPathArray(1)
                            If OASLogs.m_LogTransactionsReadDB Then
                                sb.AppendLine("   Logging Logging Name: " & dbNameStr)
                                sb.AppendLine("   Field Name: " & FieldName)
                                sb.AppendLine("   ")
                            End If
                            Dim configdb As ClassDB = OASDataLog.DBs.GetDB(dbNameStr)
                            If configdb Is Nothing Then
                                If OASLogs.m_LogTransactionsReadDB Then sb.AppendLine("   *** Logging Logging not found.")
                            Else
                                keys_Data.Add(TagName)
                                values_GroupName.Add(dbName)
                                ' Continuous, continuous narrow and snapshot groups carry their
                                ' LoggingRate. Every other type gets Double.MaxValue, so it loses
                                ' to any rated candidate in the selection below.
                                If configdb.LoggingType = LoggingTypeTypes.Continuous Or configdb.LoggingType = LoggingTypeTypes.ContinuousNarrow Or configdb.LoggingType = LoggingTypeTypes.Snapshot Then
                                    values_DoubleData.Add(configdb.LoggingRate)
                                Else
                                    values_DoubleData.Add(Double.MaxValue)
                                End If
                            End If
                        End If
                    Else
                        If OASLogs.m_LogTransactionsReadDB Then sb.AppendLine("  Finding Field Names from Tags")
                        ' Otherwise every field of every group is searched, matching either the
                        ' full path or the local name, and each match adds a candidate. A field
                        ' that lists the tag twice adds two candidates.
                        For Each dbName In DBNames
                            Dim configdb As ClassDB = OASDataLog.DBs.GetDB(dbName)
                            If configdb IsNot Nothing Then
                                For Each field In configdb.DBFields
                                    Dim FieldTags() As String = field.Tags
                                    If FieldTags.GetLength(0) > 0 Then
                                        For counter = 0 To FieldTags.GetLength(0) - 1
                                            If FieldTags(counter) = FullTagPaths(VariousFtyp) Then
                                                keys_Data.Add(dbName & "." & field.DBFieldName)
                                                values_GroupName.Add(dbName)
                                                If OASLogs.m_LogTransactionsReadDB Then
                                                    sb.AppendLine("   Logging Logging Name: " & dbName)
                                                    sb.AppendLine("   Field Name: " & field.DBFieldName)
                                                    sb.AppendLine("   ")
                                                End If
                                                If configdb.LoggingType = LoggingTypeTypes.Continuous Or configdb.LoggingType = LoggingTypeTypes.ContinuousNarrow Or configdb.LoggingType = LoggingTypeTypes.Snapshot Then
                                                    values_DoubleData.Add(configdb.LoggingRate)
                                                Else
                                                    values_DoubleData.Add(Double.MaxValue)
                                                End If
                                            ElseIf TagName <> "" AndAlso FieldTags(counter) = TagName Then
                                                keys_Data.Add(dbName & "." & field.DBFieldName)
                                                values_GroupName.Add(dbName)
                                                If OASLogs.m_LogTransactionsReadDB Then
                                                    sb.AppendLine("   Logging Logging Name: " & dbName)
                                                    sb.AppendLine("   Field Name: " & field.DBFieldName)
                                                    sb.AppendLine("   ")
                                                End If
                                                If configdb.LoggingType = LoggingTypeTypes.Continuous Or configdb.LoggingType = LoggingTypeTypes.ContinuousNarrow Or configdb.LoggingType = LoggingTypeTypes.Snapshot Then
                                                    values_DoubleData.Add(configdb.LoggingRate)
                                                Else
                                                    values_DoubleData.Add(Double.MaxValue)
                                                End If
                                            End If
                                        Next
                                    End If
                                Next field
                            End If
                        Next dbName
                    End If

                    ' With no candidate an empty name is added, so the arrays passed on stay
                    ' index-aligned with FullTagPaths.
                    If values_GroupName.Count < 1 Then
                        tagNamesForHistory.Add("")
                        If OASLogs.m_LogTransactionsReadDB Then sb.AppendLine("  **** No fields found")
                    Else
                        If values_GroupName.Count = 1 Then
                            ' if only one TagBasedHistory, use it, otherwise, find the highest rate.
                            tagNamesForHistory.Add(CStr(keys_Data(0)))
                        Else
                            ' Need to find the slowest rate.  Find the first rate and use it.
                            Dim slowestRate As Double = Double.MaxValue
                            ' Picks the candidate with the smallest rate value. The comparison is
                            ' strict, so the first one wins a tie, and if all are Double.MaxValue
                            ' the first candidate is kept. Example: rates {5, 1, MaxValue} choose
                            ' index 1.
                            Dim counted As Integer = 0
                            Dim slowestCounted As Integer = 0
                            For Each rate As Double In values_DoubleData
                                If rate < slowestRate Then
                                    slowestRate = rate
                                    slowestCounted = counted
                                    If rate < speed1 Then speed1 = rate
                                End If
                                counted = counted + 1
                            Next rate
                            tagNamesForHistory.Add(CStr(keys_Data(slowestCounted)))
                        End If
                    End If
                Next VariousFtyp
                ' The time frame is the span in seconds; e.g. start 08:00 and end 09:00 give 3600.
                Dim HistoryTimeSpan As TimeSpan = HistoryEndDate.Subtract(HistoryStartDate)
                Dim HistoryTimeFrame As Double = HistoryTimeSpan.TotalSeconds
                ' GetHistorySampleRate replaces any rate seen while choosing candidates.
                speed1 = GetHistorySampleRate(tagNamesForHistory.ToArray, HistoryTimeSpan.TotalSeconds)
                ' Dates are formatted with SQLDateFormat and parsed again by the Process method
                ' using the en-US culture, so that format must be one Convert.ToDateTime can read
                ' back.
                Dim newStartDateStr As String = HistoryStartDate.ToString(OASDataLog.SQLDateFormat)
                Dim newEndDateStr As String = HistoryEndDate.ToString(OASDataLog.SQLDateFormat)
                If OASLogs.m_LogTransactionsReadDB Then
                    sb.AppendLine("  HistoryStartDateString: " & newStartDateStr)
                    sb.AppendLine("  HistoryEndDateString: " & newEndDateStr)
                End If

                ' DateAndTimeAsLocal is passed as False, so the reparsed dates are not converted
                ' to local time.
                If ReturnAllDataWithTimes Then
                    localSyncHistoryChartDataReturnAllDataProcess(SecUserName, SecPasswordEncrypted, ChartInstanceGUID, tagNamesForHistory.ToArray, FullTagPaths, HistoryStatProcessing, newStartDateStr, newEndDateStr, HistoryTimeFrame, speed1, HistoryMatchingIndex, False)
                Else
                    localSyncHistoryChartDataWithStringsProcess(SecUserName, SecPasswordEncrypted, ChartInstanceGUID, tagNamesForHistory.ToArray, FullTagPaths, HistoryStatProcessing, newStartDateStr, newEndDateStr, HistoryTimeFrame, speed1, HistoryMatchingIndex, False)
                End If

                ' The trace is written only after a successful request; the handlers below log
                ' just the exception.
                If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB", sb.ToString)

            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RequestHistoryWithJustTagNamesProcess: Exception: " & ex.Message)
                If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB", "*** RequestHistoryWithJustTagNamesProcess: Exception: " & ex.Message)
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RequestHistoryWithJustTagNamesProcess: Main Exception: " & ex.Message)
            If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB", "*** RequestHistoryWithJustTagNamesProcess: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the Group.Field names holding history for a tag, either on this thread or through the
    ''' data log config queue. The queued form waits in 50 ms steps, with no upper bound, until a
    ''' response keyed by its ConfigRefValue appears in m_DBConfigResponses. It then removes that
    ''' response and returns its Value as a String array.
    ''' </summary>
    Friend Shared Function GetHistoryTagNames_FromTagPath(ByVal FullTagPath As String, ByVal LocalTagPath As String, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return GetHistoryTagNames_FromTagPathProcess(FullTagPath, LocalTagPath)
            Else
                Dim Values(1) As Object
                Values(0) = FullTagPath
                Values(1) = LocalTagPath
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASDataLog.m_DBConfigQueue
                    OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("GetHistoryTagNames_FromTagPath", Values, ConfigRefValue))
                End SyncLock
                Do
                    Threading.Thread.Sleep(50)
                Loop Until OASDataLog.m_DBConfigResponses.ContainsKey(ConfigRefValue)
                Dim ResponseMessage As ClassNameAndObject = CType(OASDataLog.m_DBConfigResponses(ConfigRefValue), ClassNameAndObject)
                OASDataLog.m_DBConfigResponses.Remove(ConfigRefValue)
                Return CType(ResponseMessage.Value, String())
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: GetHistoryTagNames_FromTagPath: Main Exception: " & ex.Message)
            Return Array.Empty(Of String)()
        End Try
    End Function

    ''' <summary>
    ''' Scans every field of every logging group in GetDBNames order, adding Group.Field for each
    ''' tag entry equal to FullTagPath or to a non-empty LocalTagPath. A field can appear more than
    ''' once when several of its entries match. Any exception during the scan returns an empty array
    ''' rather than the partial list.
    ''' </summary>
    Friend Shared Function GetHistoryTagNames_FromTagPathProcess(ByVal FullTagPath As String, ByVal LocalTagPath As String) As String()
        Try
            Dim DBNames() As String = Array.Empty(Of String)()
            Dim dbName As String
            Dim tempList = New List(Of String)
            Dim field As ClassDBField
            Dim fieldTags() As String
            Dim counter As Integer
            Try
                DBNames = OASDataLog.DBs.GetDBNames()
                For Each dbName In DBNames
                    Dim configdb As ClassDB = OASDataLog.DBs.GetDB(dbName)
                    If configdb IsNot Nothing Then
                        For Each field In configdb.DBFields
                            fieldTags = field.Tags
                            If fieldTags.GetLength(0) > 0 Then
                                For counter = 0 To fieldTags.GetLength(0) - 1
                                    If fieldTags(counter) = FullTagPath Then
                                        tempList.Add(dbName & "." & field.DBFieldName)
                                    End If
                                    If LocalTagPath <> "" Then
                                        If fieldTags(counter) = LocalTagPath Then
                                            tempList.Add(dbName & "." & field.DBFieldName)
                                        End If
                                    End If
                                Next
                            End If
                        Next field
                    End If
                Next dbName
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetHistoryTagNames_FromTagPath: FullTagPath: " & FullTagPath & " LocalTagPath: " & LocalTagPath & " Exception: " & ex.Message)
                Return Array.Empty(Of String)()
            End Try
            Return tempList.ToArray
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: GetHistoryTagNames_FromTagPath: Main Exception: " & ex.Message)
            Return Array.Empty(Of String)()
        End Try
    End Function

    ''' <summary>
    ''' Same direct-or-queued handshake as GetHistoryTagNames_FromTagPath, with just the group name
    ''' as the queued value. Errors return {"Error", message}.
    ''' </summary>
    Private Shared Function localGetHistoryTagNames(ByVal DBName As String, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetHistoryTagNamesProcess(DBName)
            Else
                Dim Values As String = DBName
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASDataLog.m_DBConfigQueue
                    OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("localGetHistoryTagNames", Values, ConfigRefValue))
                End SyncLock
                Do
                    Threading.Thread.Sleep(50)
                Loop Until OASDataLog.m_DBConfigResponses.ContainsKey(ConfigRefValue)
                Dim ResponseMessage As ClassNameAndObject = CType(OASDataLog.m_DBConfigResponses(ConfigRefValue), ClassNameAndObject)
                OASDataLog.m_DBConfigResponses.Remove(ConfigRefValue)
                Return CType(ResponseMessage.Value, String())
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetHistoryTagNames: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error obtaining history tag names"}
        End Try
    End Function

    ''' <summary>
    ''' Returns {"Success", field1, ..., fieldN} for the group, so a group with three fields gives
    ''' four entries. A missing group, or a lookup that throws, gives {"Error", message}.
    ''' </summary>
    Friend Shared Function localGetHistoryTagNamesProcess(ByVal DBName As String) As String()
        Dim returnValue(1) As String
        Try
            Dim configdb As ClassDB
            Try
                configdb = OASDataLog.DBs.GetDB(DBName)
                If configdb Is Nothing Then
                    If OASLogs.m_LogErrors Then OASLogs.LogError("GetHistoryTagNames: Logging Group does not exist DBName: " & DBName)
                    returnValue(0) = "Error"
                    returnValue(1) = "Cannot retrieve History Tag Names, Group does not exist"
                    Return returnValue
                End If
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetHistoryTagNames: Logging Group does not exist DBName: " & DBName)
                returnValue(0) = "Error"
                returnValue(1) = "Cannot retrieve History Tag Names, Group does not exist"
                Return returnValue
            End Try

            ' DBFields.GetLength(0) sizes the array with one extra slot for the Success marker at
            ' index 0.
            Dim tempArray(configdb.DBFields.GetLength(0)) As String
            tempArray(0) = "Success"
            Dim counter = 1
            Dim field As ClassDBField
            For Each field In configdb.DBFields
                tempArray(counter) = field.DBFieldName
                counter = counter + 1
            Next field
            Return tempArray
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetHistoryTagNames: Main Exception: " & ex.Message)
            returnValue = New String() {"Error", "Error obtaining history tag names"}
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Same handshake as localGetHistoryTagNames, carrying the tag name as the queued value.
    ''' </summary>
    Private Shared Function localGetHistoryTagNamesFromTagName(ByVal TagName As String, ByVal CallDirectly As Boolean) As String()
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localGetHistoryTagNamesFromTagNameProcess(TagName)
            Else
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASDataLog.m_DBConfigQueue
                    OASDataLog.m_DBConfigQueue.Enqueue(New ClassNameAndObject("localGetHistoryTagNamesFromTagName", TagName, ConfigRefValue))
                End SyncLock
                Do
                    Threading.Thread.Sleep(50)
                Loop Until OASDataLog.m_DBConfigResponses.ContainsKey(ConfigRefValue)
                Dim ResponseMessage As ClassNameAndObject = CType(OASDataLog.m_DBConfigResponses(ConfigRefValue), ClassNameAndObject)
                OASDataLog.m_DBConfigResponses.Remove(ConfigRefValue)
                Return CType(ResponseMessage.Value, String())
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetHistoryTagNamesFromTagName: Main Exception: " & ex.Message)
            Return New String() {"Error", "Error obtaining history tag names"}
        End Try
    End Function

    ''' <summary>
    ''' Returns the sorted Group.Field names of every field whose tags contain TagName. Only
    ''' continuous, data-change-row, event-driven, snapshot and specific-time-of-day groups are
    ''' searched. The result is {"Success", names...}, or just {"Success"} when nothing matches.
    ''' </summary>
    Friend Shared Function localGetHistoryTagNamesFromTagNameProcess(ByVal TagName As String) As String()
        Dim returnValue(1) As String
        Try
            Dim TempList = New List(Of Object)
            Try
                For Each configdb As ClassDB In OASDataLog.DBs.GetConfigDBs().Values
                    If configdb.LoggingType = LoggingTypeTypes.Continuous Or configdb.LoggingType = LoggingTypeTypes.DataChangeRow Or configdb.LoggingType = LoggingTypeTypes.EventDriven Or configdb.LoggingType = LoggingTypeTypes.Snapshot Or configdb.LoggingType = LoggingTypeTypes.SpecificTimeOfDay Then
                        Dim field As ClassDBField
                        For Each field In configdb.DBFields
                            For Each fieldTag As String In field.Tags
                                ' Exit For leaves only the tag loop, so each field is added at
                                ' most once and the search moves on to the next field.
                                If TagName = fieldTag Then
                                    TempList.Add(configdb.Name & "." & field.DBFieldName)
                                    Exit For
                                End If
                            Next fieldTag
                        Next field
                    End If
                Next
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("GetHistoryTagNamesFromTagName: Exception: " & ex.Message)
                returnValue(0) = "Error"
                returnValue(1) = "Cannot retrieve History Tag Names, Exception: " & ex.Message
                Return returnValue
            End Try

            ' Sized to hold the marker plus every name. TempList holds strings, so Sort orders
            ' them with String.CompareTo.
            Dim returnTagList(TempList.Count) As String
            returnTagList(0) = "Success"
            Dim counter As Integer = 1
            If TempList.Count > 0 Then
                TempList.Sort()
                For Each historyTagName As String In TempList
                    returnTagList(counter) = historyTagName
                    counter = counter + 1
                Next historyTagName
            End If
            Return returnTagList
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetHistoryTagNamesFromTagNameProcess: Main Exception: " & ex.Message)
            returnValue = New String() {"Error", "Error obtaining history tag names"}
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Removes a real-time chart from the cache. Only ChartInstanceGUIDToRemove is used, and the
    ''' counter is raised before the removal is attempted.
    ''' </summary>
    Friend Shared Sub RemoveTrendBroadcasts(ByVal NetworkNode_GUIDToRemove As String, ByVal ChartInstanceGUIDToRemove As String, ByVal RefreshConnections As Boolean)
        Try
            CountOfRemoveTrendBroadcasts = CountOfRemoveTrendBroadcasts + 1
            TrendDataForCharts.RemoveChartInstanceGUID(ChartInstanceGUIDToRemove)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: RemoveTrendBroadcasts: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for arrays produced for charts; all routing happens in SafeInvokeTrendDataEvent.
    ''' </summary>
    Friend Shared Sub BroadcastTrendData(ByVal trendData() As Object, ByVal HistoryChart As Boolean, ByVal ChartGUIDString As String)
        SafeInvokeTrendDataEvent(trendData, HistoryChart, ChartGUIDString)
    End Sub

    ''' <summary>
    ''' Routes one broadcast array. A history array (at least 12 elements, GUID at index 10) goes to
    ''' a waiting blocking caller if its GUID is registered there, otherwise into that history
    ''' chart's queue. Then any array with at least 11 elements is queued for the real-time chart
    ''' named by ChartGUIDString, so a history array whose ChartGUIDString names a real-time chart
    ''' goes to both. Pens that are not accepting data, or that raise an error, are removed.
    ''' </summary>
    Private Shared Sub SafeInvokeTrendDataEvent(ByVal trendData() As Object, ByVal HistoryChart As Boolean, ByVal ChartGUIDString As String)
        Try
            CountOfSafeInvokeTrendDataEvent = CountOfSafeInvokeTrendDataEvent + 1
            If HistoryChart Then
                If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB" & ChartGUIDString, "SafeInvokeTrendDataEvent")
                Dim m_NumberOfHeaderRows As Integer = 12
                If trendData.GetLength(0) < m_NumberOfHeaderRows Then
                    If OASLogs.m_LogTransactionsReadDB Then OASLogs.LogCustomString("ReadDB" & ChartGUIDString, "SafeInvokeTrendDataEvent: trendData length less than m_NumberOfHeaderRows")
                    Exit Sub
                End If
                Dim secGUID As String = CStr(trendData(10))
                ' Once a blocking caller's result is handed over, its GUID leaves the awaited set,
                ' so a second array with the same GUID would take the chart path.
                If m_colGetDatabaseDataGUIDs.ContainsKey(secGUID) Then
                    SyncLock m_colGetDatabaseDataGUIDs
                        m_colGetDatabaseDataGUIDs.Remove(secGUID)
                    End SyncLock
                    SyncLock m_colGetDatabaseDataValues
                        ' Add throws if a result is already stored for this GUID, for example an
                        ' error posted first by localGetDataLoggingData. That exception goes to
                        ' the outer handler and is logged.
                        m_colGetDatabaseDataValues.Add(secGUID, trendData)
                    End SyncLock
                Else
                    SyncLock m_colHistoryChartInstanceGUIDs
                        SyncLock m_colHistoryChartLastPolled
                            Dim tempPens As ClassChartDataPensHistory = Nothing
                            If m_colHistoryChartInstanceGUIDs.ContainsKey(secGUID) Then tempPens = m_colHistoryChartInstanceGUIDs(secGUID)
                            If tempPens IsNot Nothing Then
                                Try
                                    ' Only pens with SyncConnection set accept rows; otherwise the
                                    ' history chart is dropped from both maps.
                                    If tempPens.SyncConnection Then
                                        SyncLock tempPens.queueSyncMessages
                                            tempPens.queueSyncMessages.Enqueue(trendData)
                                        End SyncLock
                                    Else
                                        Try
                                            m_colHistoryChartInstanceGUIDs.Remove(secGUID)
                                        Catch
                                        End Try
                                        Try
                                            m_colHistoryChartLastPolled.Remove(secGUID)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                Catch ex As Exception
                                    ' Any error while queuing also drops the history chart from
                                    ' both maps.
                                    Try
                                        m_colHistoryChartInstanceGUIDs.Remove(secGUID)
                                    Catch
                                    End Try
                                    Try
                                        m_colHistoryChartLastPolled.Remove(secGUID)
                                    Catch
                                    End Try
                                End Try
                            End If
                        End SyncLock
                    End SyncLock
                End If
            End If
            ' The real-time path needs at least 11 elements.
            Dim m_NumberOfHeaderSyncTrend As Integer = 11
            If trendData.GetLength(0) < m_NumberOfHeaderSyncTrend Then Exit Sub
            Dim datasource As ClassChartDataPens = Nothing

            SyncLock TrendDataForCharts.m_colChartInstanceGUIDs
                If TrendDataForCharts.m_colChartInstanceGUIDs.ContainsKey(ChartGUIDString) Then datasource = TrendDataForCharts.m_colChartInstanceGUIDs(ChartGUIDString)
            End SyncLock
            If datasource IsNot Nothing Then
                Try
                    If datasource.SyncConnection Then
                        SyncLock datasource.queueSyncMessages
                            ' A chart holding more than 40 pending arrays is removed instead of
                            ' its queue growing further. With 41 waiting, the next array removes
                            ' the chart rather than being queued.
                            If datasource.queueSyncMessages.Count > 40 Then
                                Try
                                    CountOfRemoveTrendBroadcasts = CountOfRemoveTrendBroadcasts + 1
                                    TrendDataForCharts.RemoveChartInstanceGUID(ChartGUIDString)
                                Catch ex As Exception
                                End Try
                            Else
                                datasource.queueSyncMessages.Enqueue(trendData)
                            End If
                        End SyncLock
                    Else
                        ' A chart that is not in sync mode is removed on the first array addressed
                        ' to it.
                        Try
                            CountOfRemoveTrendBroadcasts = CountOfRemoveTrendBroadcasts + 1
                            TrendDataForCharts.RemoveChartInstanceGUID(ChartGUIDString)
                        Catch ex As Exception
                        End Try
                    End If
                Catch ex As Exception
                    Try
                        CountOfRemoveTrendBroadcasts = CountOfRemoveTrendBroadcasts + 1
                        TrendDataForCharts.RemoveChartInstanceGUID(ChartGUIDString)
                    Catch
                    End Try

                End Try
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SafeInvokeTrendDataEvent: Main Exception: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The Function has no Return, so it yields Nothing, and localResetTrendXSamples passes that
    ''' Nothing back to callers on the direct path.
    ''' </summary>
    Friend Shared Function localResetTrendXSamplesProcess(ByVal TagNames() As String) As String()
        ' Resets Trend points that only have TimeSamples to xSamples
        TrendDataForCharts.ResetSamplesOnlyTrendPoints(TagNames)
    End Function

    ''' <summary>
    ''' Requires the SetAllowedTimeFrameSampleRates right. Failures return {"Error", message}, with
    ''' the validation message after a blank line.
    ''' </summary>
    Friend Shared Function SecureResetTrendXSamples(ByVal SecUserName As String, ByVal SecPasswordEncrypted As String, ByVal TagNames() As String, ByVal CallDirectly As Boolean) As String()
        Dim returnValue(1) As String
        Try
            Dim ErrorMessage As String = ""
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SetAllowedTimeFrameSampleRates", ErrorMessage, False) Then
                returnValue(0) = "Error"
                returnValue(1) = "Invalid Security Access to set allowed time frame and sample rates" & vbCrLf & vbCrLf & ErrorMessage
                Return returnValue
            End If
            Return localResetTrendXSamples(TagNames, CallDirectly)
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Trends: SecureResetTrendXSamples: Main Exception: " & ex.Message)
            returnValue(0) = "Error"
            returnValue(1) = "Error resetting trend X Samples"
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Uses the tag config queue rather than the data log queue. It waits in 50 ms steps, with no
    ''' upper bound, for the response keyed by ConfigRefValue in m_TagConfigResponses.
    ''' </summary>
    Private Shared Function localResetTrendXSamples(ByVal TagNames() As String, ByVal CallDirectly As Boolean) As String()
        Dim returnValue(1) As String
        Try
            If CallDirectly Or OASRuntime.m_Stopped Then
                Return localResetTrendXSamplesProcess(TagNames)
            Else
                Dim Values(0) As Object
                Values(0) = TagNames
                Dim ConfigRefValue As String = Guid.NewGuid.ToString
                SyncLock OASTags.m_TagConfigQueue
                    OASTags.m_TagConfigQueue.Enqueue(New ClassNameAndObject("localResetTrendXSamples", Values, ConfigRefValue))
                End SyncLock
                Do
                    Threading.Thread.Sleep(50)
                Loop Until OASTags.m_TagConfigResponses.ContainsKey(ConfigRefValue)
                Dim ResponseMessage As ClassNameAndObject = CType(OASTags.m_TagConfigResponses(ConfigRefValue), ClassNameAndObject)
                OASTags.m_TagConfigResponses.Remove(ConfigRefValue)
                Return CType(ResponseMessage.Value, String())
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("Trends: localResetTrendXSamples: Main Exception: " & ex.Message)
            returnValue(0) = "Error"
            returnValue(1) = "Error resetting trend x samples"
            Return returnValue
        End Try
    End Function

    ''' <summary>
    ''' Saves the trend cache to the retain file as one flat Object array serialised by
    ''' ClassByteConvertOldVersion: {4, LongestActualTrendTimeFrame, tag count, then per tag its
    ''' key, value count and value/time pairs, and finally m_ReadyForData}. Example: one tag T1 with
    ''' 3.5 at t1 and Nothing at t2 gives {4, tf, 1, "T1", 2, 3.5, t1, Double.MinValue, t2, ready}.
    ''' LoadRealTimeTrends reads the same order.
    ''' </summary>
    Friend Shared Sub StoreRealTimeTrends()
        If EnableRetainTrendsFile Then
            Try
                Dim trendDataForCharts2 = New List(Of Object)
                ' The leading 4 marks the layout. LoadRealTimeTrends reads this slot only to step
                ' past it.
                trendDataForCharts2.Add(4)
                trendDataForCharts2.Add(ModuleCommon.LongestActualTrendTimeFrame)
                SyncLock TrendDataForCharts.colTrendData
                    SyncLock TrendDataForCharts.colTrendTime
                        trendDataForCharts2.Add(TrendDataForCharts.colTrendData.Count)
                        Dim kvp As KeyValuePair(Of String, Object)
                        For Each kvp In TrendDataForCharts.colTrendData
                            trendDataForCharts2.Add(kvp.Key)
                            Dim valueList = CType(kvp.Value, List(Of Object))
                            Dim timeList = CType(TrendDataForCharts.colTrendTime(kvp.Key), List(Of Object))
                            trendDataForCharts2.Add(valueList.Count)
                            For valueIndex = 0 To valueList.Count - 1
                                ' Nothing is stored as the Double.MinValue sentinel. On load, any
                                ' value equal to Double.MinValue, including a genuine one, comes
                                ' back as Nothing.
                                If valueList(valueIndex) Is Nothing Then
                                    trendDataForCharts2.Add(Double.MinValue)
                                Else
                                    trendDataForCharts2.Add(valueList(valueIndex))
                                End If
                                Dim TrendTime As Date = CDate(timeList(valueIndex))
                                trendDataForCharts2.Add(TrendTime)
                            Next
                        Next
                    End SyncLock
                End SyncLock
                ' m_ReadyForData is read after the cache locks are released.
                trendDataForCharts2.Add(TrendDataForCharts.m_ReadyForData)
                Dim FinalPath As String
                ' Same path rule as the other retain-file methods: a single leading backslash
                ' means relative to OASSystem.baseDir.
                If RetainTrendsFilePath.StartsWith("\") AndAlso Not RetainTrendsFilePath.StartsWith("\\") Then
                    FinalPath = OASSystem.baseDir & RetainTrendsFilePath.Remove(0, 1)
                Else
                    FinalPath = RetainTrendsFilePath
                End If
                ' WriteAllBytes replaces any existing file in full.
                IO.File.WriteAllBytes(FinalPath, ClassByteConvertOldVersion.ToByte(trendDataForCharts2.ToArray()))
            Catch ex As Exception
                If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: StoreRealTimeTrends: Main Exception: " & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Restores the trend cache from the retain file. The flat layout written by
    ''' StoreRealTimeTrends is tried first. If any step of it fails, the file is reread as a
    ''' BinaryFormatter stream in one of three layouts, chosen by its leading version number.
    ''' Entries are added with Add, so a key already present in colTrendData or colTrendTime makes
    ''' that layout's load fail.
    ''' </summary>
    Friend Shared Sub LoadRealTimeTrends()
        Dim serializationVersion As Integer
        Dim fs As FileStream
        Dim i0 As Integer
        Try
            If OASLogs.m_LogTransactionsTrending Then OASLogs.LogTransaction("LoadRealTimeTrends")
            fs = Nothing
            Dim loadOldVersion As Boolean = False
            Dim TrendDataForCharts2() As Object
            Dim keyString As String
            Dim TrendDateTime As Date
            ' Records the last step reached in the flat layout, so a failure can be reported by
            ' step number in the trending log.
            Dim localTrendErrorIndex As Integer = 0
            Try
                Dim DateTimeTrendValue As Object
                Dim FinalPath As String
                If RetainTrendsFilePath.StartsWith("\") AndAlso Not RetainTrendsFilePath.StartsWith("\\") Then
                    FinalPath = OASSystem.baseDir & RetainTrendsFilePath.Remove(0, 1)
                Else
                    FinalPath = RetainTrendsFilePath
                End If
                TrendDataForCharts2 = ClassByteConvertOldVersion.FromByte(IO.File.ReadAllBytes(FinalPath))
                Dim indexOfArray As Integer = 0
                ' Only the flat layout is decoded here, whatever the leading number holds.
                Dim fileSerializationVersion As Integer = CInt(TrendDataForCharts2(indexOfArray))
                indexOfArray = indexOfArray + 1
                localTrendErrorIndex = 1
                ModuleCommon.LongestActualTrendTimeFrame = CDbl(TrendDataForCharts2(indexOfArray))
                indexOfArray = indexOfArray + 1
                localTrendErrorIndex = 2
                SyncLock TrendDataForCharts.colTrendData
                    SyncLock TrendDataForCharts.colTrendTime
                        Dim numberOfTags As Integer = CInt(TrendDataForCharts2(indexOfArray))
                        localTrendErrorIndex = 3
                        indexOfArray = indexOfArray + 1
                        For counted = 0 To numberOfTags - 1
                            keyString = CStr(TrendDataForCharts2(indexOfArray))
                            localTrendErrorIndex = 4
                            indexOfArray = indexOfArray + 1
                            Dim numberOfValues As Integer = CInt(TrendDataForCharts2(indexOfArray))
                            localTrendErrorIndex = 5
                            indexOfArray = indexOfArray + 1
                            Dim TempValuesList = New List(Of Object)
                            Dim TempTimeList = New List(Of Object)
                            For rowCounted = 0 To numberOfValues - 1
                                localTrendErrorIndex = 6
                                DateTimeTrendValue = TrendDataForCharts2(indexOfArray)
                                indexOfArray = indexOfArray + 1
                                Try
                                    ' Double.MinValue marks a null value. A value that cannot be
                                    ' converted to Double throws in CDbl, is caught, and is kept
                                    ' as is.
                                    If CDbl(DateTimeTrendValue) = Double.MinValue Then
                                        DateTimeTrendValue = Nothing
                                    End If
                                Catch
                                End Try
                                localTrendErrorIndex = 7
                                TrendDateTime = CDate(TrendDataForCharts2(indexOfArray))
                                localTrendErrorIndex = 8
                                indexOfArray = indexOfArray + 1
                                TempValuesList.Add(DateTimeTrendValue)
                                TempTimeList.Add(TrendDateTime)
                            Next
                            localTrendErrorIndex = 9
                            ' Tags already added stay in the cache if a later tag fails and the
                            ' BinaryFormatter reader then runs.
                            TrendDataForCharts.colTrendData.Add(keyString, TempValuesList)
                            localTrendErrorIndex = 10
                            TrendDataForCharts.colTrendTime.Add(keyString, TempTimeList)
                        Next
                        localTrendErrorIndex = 11
                    End SyncLock
                End SyncLock
                ' The trailing flag restores whether the cache was ready for data when it was
                ' saved.
                TrendDataForCharts.m_ReadyForData = CBool(TrendDataForCharts2(indexOfArray))
                If OASLogs.m_LogTransactionsTrending Then OASLogs.LogTransaction("LoadRealTimeTrends: TrendDataForCharts.m_ReadyForData: " & TrendDataForCharts.m_ReadyForData.ToString)
                indexOfArray = indexOfArray + 1
            Catch ex As Exception
                If OASLogs.m_LogTransactionsTrending Then OASLogs.LogTransaction("LoadRealTimeTrends Exception with new format.  Will try to load older version. localTrendErrorIndex: " & localTrendErrorIndex.ToString)
                loadOldVersion = True
            End Try
            If loadOldVersion Then
                Try
                    Dim FinalPath As String
                    If RetainTrendsFilePath.StartsWith("\") AndAlso Not RetainTrendsFilePath.StartsWith("\\") Then
                        FinalPath = OASSystem.baseDir & RetainTrendsFilePath.Remove(0, 1)
                    Else
                        FinalPath = RetainTrendsFilePath
                    End If
                    ' This layout stores one object per Deserialize call, read sequentially, with
                    ' TypeOnlyBinder.Default assigned as the binder.
                    fs = New FileStream(FinalPath, FileMode.Open)
                    Dim bf2 As New BinaryFormatter
                    bf2.Binder = TypeOnlyBinder.Default
                    If OASLogs.m_LogTransactionsTrending Then OASLogs.LogTransaction("LoadRealTimeTrends Loading old version")
                    serializationVersion = CInt(bf2.Deserialize(fs))
                    ' Version 4 and above hold the same sequence as the flat layout, but as
                    ' separately serialised objects.
                    If serializationVersion >= 4 Then
                        ModuleCommon.LongestActualTrendTimeFrame = CDbl(bf2.Deserialize(fs))
                        SyncLock TrendDataForCharts.colTrendData
                            SyncLock TrendDataForCharts.colTrendTime
                                Dim TrendTime As Date
                                For i0 = 0 To CInt(bf2.Deserialize(fs)) - 1
                                    keyString = CStr(bf2.Deserialize(fs))
                                    Dim TempValuesList = New List(Of Object)
                                    Dim TempTimeList = New List(Of Object)
                                    Dim tempValue As Object
                                    For counted = 0 To CInt(bf2.Deserialize(fs)) - 1
                                        tempValue = bf2.Deserialize(fs)
                                        Try
                                            If CDbl(tempValue) = Double.MinValue Then
                                                tempValue = Nothing
                                            End If
                                        Catch ex As Exception
                                        End Try
                                        TrendTime = CDate(bf2.Deserialize(fs))
                                        TempValuesList.Add(tempValue)
                                        TempTimeList.Add(TrendTime)
                                    Next
                                    TrendDataForCharts.colTrendData.Add(keyString, TempValuesList)
                                    TrendDataForCharts.colTrendTime.Add(keyString, TempTimeList)
                                Next
                            End SyncLock
                        End SyncLock
                        TrendDataForCharts.m_ReadyForData = CBool(bf2.Deserialize(fs))
                        If OASLogs.m_LogTransactionsTrending Then OASLogs.LogTransaction("LoadRealTimeTrends: TrendDataForCharts.m_ReadyForData: " & TrendDataForCharts.m_ReadyForData.ToString)
                    ElseIf serializationVersion >= 2 Then
                        Dim ClassChartDataX As ClassChartData
                        For i0 = 0 To CInt(bf2.Deserialize(fs)) - 1
                            keyString = CStr(bf2.Deserialize(fs))
                            ClassChartDataX = CType(bf2.Deserialize(fs), ClassChartData)
                            ' The longest time frame is m_TimeFrame divided by 1000; e.g. 3600000
                            ' gives 3600.
                            If ModuleCommon.LongestActualTrendTimeFrame < ClassChartDataX.m_TimeFrame / 1000 Then
                                ModuleCommon.LongestActualTrendTimeFrame = ClassChartDataX.m_TimeFrame / 1000
                            End If
                            TrendDataForCharts.AddTrendPoints(ClassChartDataX.GetTrendPoints)
                            TrendDataForCharts.UpdateValues(ClassChartDataX.GetTrendData)
                        Next i0
                        TrendDataForCharts.m_ReadyForData = True
                        TrendDataForCharts.ProcessDataIn()
                    Else
                        ' Below version 2 the file holds one Hashtable of ClassChartData. It is
                        ' copied into a string-keyed dictionary, then loaded entry by entry as for
                        ' versions 2 and 3.
                        Dim tempDictionary = CType(bf2.Deserialize(fs), Hashtable)
                        Dim colChartDataX As New Dictionary(Of String, Object)
                        If tempDictionary IsNot Nothing Then
                            Dim en1 As IDictionaryEnumerator = tempDictionary.GetEnumerator()
                            While en1.MoveNext()
                                Dim entry As DictionaryEntry = CType(en1.Current, DictionaryEntry)
                                colChartDataX.Add(entry.Key.ToString, entry.Value)
                            End While
                        End If

                        ' Added to get ClassTrendX.ProcessDataIn called only once since
                        ' it takes some time
                        ' Load colChartData. We must call AddTrendPoints(), UpdateValues() and ProcessDataIn().
                        ' This step will set up additional run time parameters for the ClassChartData objects.
                        ' The Run time values are derrived though.
                        For Each ClassChartDataY As ClassChartData In colChartDataX.Values
                            If ModuleCommon.LongestActualTrendTimeFrame < ClassChartDataY.m_TimeFrame / 1000 Then
                                ModuleCommon.LongestActualTrendTimeFrame = ClassChartDataY.m_TimeFrame / 1000
                            End If
                            TrendDataForCharts.AddTrendPoints(ClassChartDataY.GetTrendPoints)
                            TrendDataForCharts.UpdateValues(ClassChartDataY.GetTrendData)
                        Next
                        TrendDataForCharts.m_ReadyForData = True
                        TrendDataForCharts.ProcessDataIn()
                    End If
                    fs.Close()
                Catch ex As Exception
                    ' Trends may have changed in the Config File.  No need for being able to load them.
                    If OASLogs.m_LogErrors Then OASLogs.LogError("LoadRealTimeTrend: Exception")
                    ' A file that neither reader understands is logged and abandoned. The stream
                    ' is closed, and whatever was already added stays in the cache.
                    Try
                        If fs IsNot Nothing Then fs.Close()
                    Catch
                    End Try
                    Exit Sub
                End Try
            End If
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: LoadRealTimeTrends: Main Exception")
        End Try
    End Sub

    ''' <summary>
    ''' Creates the retain file's directory when retention is on and the path is neither empty nor
    ''' exactly C:\. The path is resolved as in the other retain-file methods. The last
    ''' separator-delimited segment is taken as the file name and dropped, and the remaining
    ''' directory is created if missing. Example: with baseDir D:\App\ the default path becomes
    ''' D:\App\RetainValues\OAS.RealTimeTrends, and the directory is D:\App\RetainValues.
    ''' </summary>
    Friend Shared Sub CheckIfRetainTrendsDirectoryExists()
        If EnableRetainTrendsFile AndAlso RetainTrendsFilePath <> "" AndAlso RetainTrendsFilePath <> "C:\" Then
            Try
                Dim FinalPath As String
                If RetainTrendsFilePath.StartsWith("\") AndAlso Not RetainTrendsFilePath.StartsWith("\\") Then
                    FinalPath = OASSystem.baseDir & RetainTrendsFilePath.Remove(0, 1)
                Else
                    FinalPath = RetainTrendsFilePath
                End If

                ' Splits only on DirectorySeparatorChar. A path with fewer than two segments has
                ' no directory part and is skipped.
                Dim splitPath() As String = FinalPath.Split(IO.Path.DirectorySeparatorChar)
                If splitPath Is Nothing Then Exit Sub
                If splitPath.Length < 2 Then Exit Sub
                Dim fileName As String = splitPath(splitPath.Length - 1)
                ' The directory is the full path minus the file name, with one trailing separator
                ' trimmed.
                Dim directoryName As String = FinalPath.Remove(FinalPath.Length - fileName.Length, fileName.Length)
                If directoryName.EndsWith(IO.Path.DirectorySeparatorChar) Then directoryName = directoryName.Remove(directoryName.Length - 1, 1)
                If Not IO.Directory.Exists(directoryName) Then
                    ' Creation errors are ignored; a later StoreRealTimeTrends write then fails
                    ' and logs its own error.
                    Try
                        IO.Directory.CreateDirectory(directoryName)
                    Catch
                    End Try
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads the allowed trend time frames file from OASSystem.baseDir to find the longest allowed
    ''' time frame. For version 1 and above the file holds a count, then a key, a time frame and a
    ''' sample rate per entry. Only the largest time frame is kept, and LongestAllowedTrendTimeFrame
    ''' becomes that value divided by 1000. Example: frames 60000 and 3600000 give 3600. A missing
    ''' or unreadable file leaves the setting unchanged without logging.
    ''' </summary>
    Friend Shared Sub localLoadAllowedTimeFrameAndSampleRates()
        Dim fs As FileStream = Nothing
        Dim bf As BinaryFormatter
        Dim serializationVersion As Integer
        Dim keyString As String
        Dim tempTimeFrame As Double
        Dim tempSampleRate As Double
        Dim highestTimeFrame As Double = 0
        Try
            Try
                fs = New FileStream(OASSystem.baseDir & "OPCSystems.TrendTimeFrames", FileMode.Open)
                bf = New BinaryFormatter
                bf.Binder = TypeOnlyBinder.Default
                serializationVersion = CInt(bf.Deserialize(fs))
                If serializationVersion >= 1 Then
                    For i1 As Integer = 0 To CInt(bf.Deserialize(fs)) - 1
                        ' A failure while reading one entry is skipped, and the loop moves on to
                        ' the next count.
                        Try
                            keyString = CStr(bf.Deserialize(fs))
                            tempTimeFrame = CDbl(bf.Deserialize(fs))
                            tempSampleRate = CDbl(bf.Deserialize(fs))
                            If highestTimeFrame < tempTimeFrame Then
                                highestTimeFrame = tempTimeFrame
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    ' Zero entries, or entries whose time frames are all zero or less, leave the
                    ' current setting in place.
                    If highestTimeFrame > 0 Then
                        ModuleCommon.LongestAllowedTrendTimeFrame = highestTimeFrame / 1000
                    End If
                End If
                fs.Close()
            Catch ex As Exception
                Try
                    If fs IsNot Nothing Then
                        fs.Close()
                    End If
                Catch
                End Try
            End Try
        Catch ex As Exception
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localLoadAllowedTimeFrameAndSampleRates: Main Exception")
        End Try
    End Sub

End Class
