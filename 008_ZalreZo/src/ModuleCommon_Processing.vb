Module ModuleCommon_Processing

#Region "Process Master Values from Driver"

    ''' <summary>
    ''' Processes values from the read protobuff messages and sorts the data into the storage tag objects.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub ProcessValues()

        ' Anything not caught by the inner Try blocks ends this cycle at the point of failure and
        ' is only logged.
        Try

            'Initialize the Last Process Values Index to 0
            m_LastIndexInProcessValues = 0

            'Check to see if the runtime is running.
            'If the runtime is not running then lets flush all of the write values from the write handlers
            'This will prevent an old write value from being written when the runtime goes active later.
            If Not FENREVELRuntime.m_InRuntime Then

                m_LastIndexInProcessValues = 1

                SyncLock resetValueDelayQueue

                    If resetValueDelayQueue.Count > 0 Then

                        ' Pending delayed resets are discarded too. Deadlines that pass while the
                        ' runtime is stopped then queue no reset write when it starts again.
                        resetValueDelayQueue.Clear()

                    End If

                End SyncLock

                'Regular write - clear out the queue
                Dim flushedWriteValue As ClassWriteValue
                ' Each empty loop drains its queue by discarding items. Anything enqueued after
                ' the queue reads empty stays for a later cycle.
                Do While FENREVELWriteTagValues.writeValueQueue.TryDequeue(flushedWriteValue)
                Loop

                'Regular write with Guid - clear out the queue
                Dim flushedWriteValueWithGuid As ClassWriteValueWithGuid
                Do While FENREVELWriteTagValues.writeValueWithGuidQueue.TryDequeue(flushedWriteValueWithGuid)
                Loop

                'Regular write with result - clear out the queue
                'Increment write results dictionary so that WriteTagGuid will invoke method to return unexecuted results
                SyncLock ColWriteTagsWithResults

                    Dim writevalwr As ClassWriteValueWithResult
                    Dim wv As ClassWriteTagsResultEntry
                    Dim CompletedCount As Boolean
                    Do While FENREVELWriteTagValues.writeValueWithResultQueue.TryDequeue(writevalwr)

                        If ColWriteTagsWithResults.ContainsKey(writevalwr.WriteTagsGuid) Then

                            wv = ColWriteTagsWithResults(writevalwr.WriteTagsGuid)
                            CompletedCount = False
                            SyncLock wv.Results

                                ' Add or overwrite, so a repeated WriteIndex neither throws nor
                                ' counts twice. Results.Count therefore counts distinct indexes.
                                If Not wv.Results.ContainsKey(writevalwr.WriteIndex) Then

                                    'Set It As Unknown
                                    wv.Results.Add(writevalwr.WriteIndex, 5)

                                Else

                                    'Set It As Unknown
                                    wv.Results(writevalwr.WriteIndex) = 5

                                End If

                                ' The check uses >= rather than =, so an entry that holds more
                                ' results than expected still signals. The flag is computed under
                                ' the wv.Results lock, and MRE is set after that lock is released.
                                CompletedCount = wv.Results.Count >= wv.ExpectedCount

                            End SyncLock

                            'Check to see if Expected count reached
                            If CompletedCount Then
                                wv.MRE.Set()
                            End If

                        End If

                    Loop

                End SyncLock

                'Regular write with result with time stamps - clear out the queue
                'Increment write results dictionary so that WriteTagGuid will invoke method to return unexecuted results
                SyncLock ColWriteTagsWithResults

                    Dim writevalwrts As ClassWriteValueWithResult
                    Dim wv As ClassWriteTagsResultEntry
                    Dim CompletedCount As Boolean
                    ' This repeats the handling above for the time-stamped result queue. An entry
                    ' keyed by WriteTagsGuid can be completed by writes from either queue.
                    Do While FENREVELWriteTagValues.writeValueQueueWithResultsWithTimeStamps.TryDequeue(writevalwrts)

                        If ColWriteTagsWithResults.ContainsKey(writevalwrts.WriteTagsGuid) Then

                            wv = ColWriteTagsWithResults(writevalwrts.WriteTagsGuid)
                            CompletedCount = False
                            SyncLock wv.Results

                                If Not wv.Results.ContainsKey(writevalwrts.WriteIndex) Then

                                    'Set It As Unknown
                                    wv.Results.Add(writevalwrts.WriteIndex, 5)

                                Else

                                    'Set It As Unknown
                                    wv.Results(writevalwrts.WriteIndex) = 5

                                End If

                                CompletedCount = wv.Results.Count >= wv.ExpectedCount

                            End SyncLock

                            'Check to see if Expected count reached
                            If CompletedCount Then
                                wv.MRE.Set()
                            End If

                        End If

                    Loop

                End SyncLock

                'Regular write with time stamps - clear out the queue
                Dim flushedTimeStampValue As ClassWriteValue
                Do While FENREVELWriteTagValues.writeValueQueueWithTimeStamps.TryDequeue(flushedTimeStampValue)
                Loop

                'Regular write with events - clear out the queue
                Dim flushedEventValue As ClassWriteValue
                Do While FENREVELWriteTagValues.writeValueQueueWithEventData.TryDequeue(flushedEventValue)
                Loop

                'UDP Receive Values
                Dim flushedUDPValue As Object
                ' Received UDP values are discarded while stopped, so readings from that period
                ' are never applied once the runtime is running again.
                Do While UDPDataValuesQueue.TryDequeue(flushedUDPValue)
                Loop

                ' Everything below is skipped while the runtime is stopped: time stamps, UDP
                ' processing, alarm, statistics and clock updates, trends and writes.
                Exit Sub

            End If

            m_LastIndexInProcessValues = 2

            'Get the UTC Date
            Dim CurrentDateUTC As Date = Date.UtcNow
            'Get the server or local time relative to the time stamp is UTC setting
            If TimeStampIsUTC Then
                ProcessValuesDate = CurrentDateUTC
            Else
                ProcessValuesDate = Date.Now
            End If

            m_LastIndexInProcessValues = 3

            m_LastIndexInProcessValues = 4

            m_LastIndexInProcessValues = 6
            'Get values if any from the Read OPC Items responses
            Dim arrayOPCValues As Object() = {}
            Dim arrayOPCErrors As BrilaRel.Read_OPC_Item() = {}
            Dim ListValues As New List(Of Object)()
            Dim OPCValue As Object

            Do While ReadOPCItemsValuesResponseQueue.TryDequeue(OPCValue)

                ListValues.Add(OPCValue)

            Loop

            Dim iNumberOfOPCValues As Integer = ListValues.ToArray().Length

            m_LastIndexInProcessValues = 7

#Region "Process Values from OPC"


            m_LastIndexInProcessValues = 9

            'Process UDP Received Values
            Dim ListofOPCValues As New List(Of Object)()
            Dim OPCVals As Object

            ' The queue is snapshotted into an array. Values that arrive during processing are
            ' handled in the next cycle.
            Do While UDPDataValuesQueue.TryDequeue(OPCVals)

                ListofOPCValues.Add(OPCVals)

            Loop

            Dim allOPCVals As Object() = ListofOPCValues.ToArray()

            Dim iNumberOfVals As Integer = allOPCVals.Length
            Dim BatchLength As Integer

            m_LastIndexInProcessValues = 10

            'Get the Local UTC time
            Dim ReceivedDate As Date = Date.UtcNow

            m_LastIndexInProcessValues = 12

            'Process the Server Values if any were returned
            If iNumberOfVals > 0 Then

                m_LastIndexInProcessValues = 13

                'Process the Individual OPC Server Tag Values, Diagnostics data and any Errors from resolution on the server
                For Each brVals As Object() In allOPCVals

                    Dim Vals As Object()

                    'Prior Version 5, previous versions did not have a zero (0) offset which contained status data
                    Vals = brVals

                    'If there is a value to report, process the responses
                    'This section will process the values for all Tag Driver Drops and also 
                    'will process errors for any Tag Driver Drops that may not be resolved
                    If Not Vals Is Nothing Then

                        'Get the Batch information for processing the responses
                        'Driver Version
                        'Number Of Tag entries reported on
                        BatchLength = 0
                        If Vals.GetLength(0) >= 3 Then

                            'Get the Length of this bunch of read values
                            If CType(Vals(0), Integer) >= 1 Then

                                BatchLength = Math.Min(CType(Vals(2), Integer), (Vals.GetLength(0) - 3) \ 5)

                            End If

                        End If

                        ' The delegates below are invoked while this lock is held. A delegate must
                        ' not wait on another thread that takes colUDPClientValues.
                        SyncLock OASUDPReceive.colUDPClientValues

                            'Process the Values read back from OPC Devices
                            'The moving parts here do need a synclock unless we want to use a faster queue like in Driver Drops for UDP
                            If BatchLength > 0 Then

                                'Process all values in the batch that was returned from the driver
                                'Match the values with the OPC Tag in the class property.
                                Dim ColTagName As String
                                Dim ColValue As Object
                                Dim ColBad As Boolean
                                Dim ColTimeStamp As Date
                                Dim ColOPCQuality As Short

                                ' Rows start at index 3, with 5 columns each: name, value, bad
                                ' flag, time stamp, quality. Example: BatchLength 2 puts tag 0 at
                                ' 3 to 7 and tag 1 at 8 to 12, so Vals needs at least 13 elements.
                                For index As Integer = 0 To BatchLength - 1

                                    'Get the values from the array and assign them to the column variables
                                    'The driver tag will always begin at index = 3
                                    'Each tag uses 5 columns: 3 + (Index * 5)
                                    ColTagName = CType(Vals(3 + (index * 5)), String)
                                    ColValue = Vals(3 + (index * 5) + 1)
                                    ColBad = CType(Vals(3 + (index * 5) + 2), Boolean)
                                    ColTimeStamp = CType(Vals(3 + (index * 5) + 3), Date)
                                    ' The quality is converted to Int16. A value outside the Short
                                    ' range throws, which ends the cycle through the outer Catch.
                                    ColOPCQuality = CType(Vals(3 + (index * 5) + 4), Int16)

                                    'the Tag Names are routed fully qualified from the driver
                                    If OASUDPReceive.colUDPClientValues.ContainsKey(ColTagName) Then

                                        Dim objUDPClientValue As ClassUDPClientValue = CType(OASUDPReceive.colUDPClientValues.Item(ColTagName), ClassUDPClientValue)
                                        ' The receive time is refreshed before the stale check
                                        ' further down, so a tag that has just received a value is
                                        ' not flagged in the same cycle.
                                        objUDPClientValue.LastUDPRecieveTime = ReceivedDate

                                        'Set the value for this tag with Time Stamp Of Last Write
                                        'This information is always updated 
                                        objUDPClientValue.UpdateValue(ColValue, ColBad, ColOPCQuality)

                                        'call the attached delegates
                                        Dim theDelegates() As ModuleCommon.DelegateUDPClientTagUpdateValues = objUDPClientValue.GetAllDelegates()
                                        For Each d As ModuleCommon.DelegateUDPClientTagUpdateValues In theDelegates

                                            d.Invoke(ColValue, ColTimeStamp, ColBad, ColOPCQuality)

                                        Next

                                    End If

                                Next

                            End If

                        End SyncLock

                    End If

                Next

            End If

            'Out of wack because we are processing the received date in the list, if it has been too long since the
            'last time a value was received through UDP for the values within the collection, then we will have to update the collection
            'with failed time ect. To denote this state to the clients.
            If OASUDPReceive.colUDPClientValues.Count > 0 Then

                Dim TimeStampData As Date

                ' TimeStampData only decides whether clients receive local or UTC time. Staleness
                ' is still judged against UTC.
                If TimeStampIsUTC Then

                    TimeStampData = ReceivedDate

                Else

                    TimeStampData = Date.Now

                End If

                SyncLock OASUDPReceive.colUDPClientValues

                    'For each tag in the list
                    'We will check now if the time for that tag has been breeched
                    For Each clientvalue As ClassUDPClientValue In OASUDPReceive.colUDPClientValues.Values

                        ' Example: with WatchdogRate 10 and ReceivedDate 12:00:30 UTC, any tag
                        ' last received before 12:00:20 is sent a bad signal. The comparison
                        ' always uses the UTC ReceivedDate, whatever TimeStampIsUTC is set to.
                        If clientvalue.LastUDPRecieveTime < ReceivedDate.AddSeconds(-OASUDPReceive.m_UDPReceive.WatchdogRate) _
                            Or clientvalue.LastUDPRecieveTime > ReceivedDate Then 'this is old and failed so lets send a bad signal

                            ' Moving the receive time to now means a silent tag is signalled once
                            ' per watchdog period, not on every cycle. With WatchdogRate 10 that
                            ' is about one bad signal every 10 seconds.
                            clientvalue.LastUDPRecieveTime = ReceivedDate

                            'call the attached delegates
                            Dim theDelegates() As ModuleCommon.DelegateUDPClientTagUpdateValues = clientvalue.GetAllDelegates()
                            For Each d As ModuleCommon.DelegateUDPClientTagUpdateValues In theDelegates

                                d.Invoke(Nothing, TimeStampData, False, 0)

                            Next

                        End If

                    Next

                End SyncLock

            End If


            m_LastIndexInProcessValues = 14

#End Region

            m_LastIndexInProcessValues = 17

            ' An exception anywhere in the time-based section skips its remaining updates for this
            ' cycle. Trends and writes still run.
            Try

                'This section will check to see if alarm shelves time outs need to be processed.
                ProcessUTCTimeUpdateCount += 1
                ' Alarm, central-time and quality-time delegates run only on every
                ' ProcessUTCTimeUpdateCountTarget-th cycle. A target of 10 means once in 10
                ' cycles; a target of 1 or less means every cycle.
                If ProcessUTCTimeUpdateCount >= ProcessUTCTimeUpdateCountTarget Then

                    ProcessUTCTimeUpdateCount = 0

                    m_LastIndexInProcessValues = 18

                    'Process Process Alarms Time Based Updates
                    'lock the Process alarm Hash Table
                    'Update master trend that is primarily used for alarms and other events driven by time changes
                    SyncLock FENREVELTags.hashTableOfProcessAlarms

                        'Check to see if there is anything in the collections
                        If FENREVELTags.hashTableOfProcessAlarms.Count > 0 Then

                            Dim CurrentDateTime As Date

                            ' Process-alarm delegates receive local or UTC time according to
                            ' TimeStampIsUTC. Central-time and quality-time delegates below always
                            ' receive UTC.
                            If TimeStampIsUTC Then

                                CurrentDateTime = Date.UtcNow

                            Else

                                CurrentDateTime = Date.Now

                            End If

                            'When the second has changed update the date time trends.
                            For Each OPCReceiverDelegate As DelegateCentralTimeUpdate In FENREVELTags.hashTableOfProcessAlarms.Values
                                ' Each invocation is wrapped on its own, so one failing subscriber
                                ' does not stop the rest. The table lock is held for the whole
                                ' loop.
                                Try
                                    OPCReceiverDelegate.Invoke(CurrentDateTime)
                                Catch
                                    'Ignore Exceptions
                                End Try
                            Next

                        End If

                    End SyncLock

                    m_LastIndexInProcessValues = 19

                    'Process UTC Date Time Based Updates
                    'lock the UTC Date Time Value Hash Table
                    'Update master trend that is primarily used for alarms and other events driven by time changes
                    SyncLock FENREVELTags.hashTableOfCentralTimeUpdates

                        'Check to see if there is anything in the collections
                        If FENREVELTags.hashTableOfCentralTimeUpdates.Count > 0 Then

                            Dim CurrentDateTime As Date = Date.UtcNow

                            'When the second has changed update the date time trends.
                            For Each OPCReceiverDelegate As DelegateCentralTimeUpdate In FENREVELTags.hashTableOfCentralTimeUpdates.Values
                                Try
                                    OPCReceiverDelegate.Invoke(CurrentDateTime)
                                Catch
                                    'Ignore Exceptions
                                End Try
                            Next

                        End If

                    End SyncLock

                    'lock the UTC Date Time Value Quality Hash Table
                    'Update master trend that is primarily used for alarms and other events driven by time changes
                    SyncLock FENREVELTags.hashTableOfQualityTimeUpdates

                        'Check to see if there is anything in the collections
                        If FENREVELTags.hashTableOfQualityTimeUpdates.Count > 0 Then

                            Dim CurrentDateTime As Date = Date.UtcNow

                            'When the second has changed update the date time trends.
                            For Each OPCReceiverDelegate As DelegateCentralTimeUpdate In FENREVELTags.hashTableOfQualityTimeUpdates.Values
                                Try
                                    OPCReceiverDelegate.Invoke(CurrentDateTime)
                                Catch
                                    'Ignore Exceptions
                                End Try
                            Next

                        End If

                    End SyncLock

                    m_LastIndexInProcessValues = 20

                End If

                'This section processes time based averages that is averaging for every reading done within an AVG tag.
                'There may be some discrepencies when no values are available to average. 
                If LastStatisticsUpdate.AddSeconds(FENREVELOptions.StatisticCalculationsFrequency) < CurrentDateUTC OrElse LastStatisticsUpdate.AddSeconds(-1) > CurrentDateUTC Then

                    ' The update time is the UTC time taken at the start of the cycle, not a fresh
                    ' reading. Delegates in this cycle see the same value that the check used.
                    LastStatisticsUpdate = CurrentDateUTC

                    'Process AVG delegates if any exist
                    SyncLock FENREVELTags.hashTableOfAVGUpdates

                        'Check to see if there is anything in the collections
                        If FENREVELTags.hashTableOfAVGUpdates.Count > 0 Then

                            'Average Calculation uses UTC Time
                            'Process every AVG value to store the latest readings
                            For Each classAverageCalculation As DelegateAVGUpdate In FENREVELTags.hashTableOfAVGUpdates.Values
                                Try
                                    classAverageCalculation.Invoke(CurrentDateUTC)
                                Catch
                                    'Ignore Exceptions
                                End Try
                            Next

                        End If

                    End SyncLock

                End If

                m_LastIndexInProcessValues = 21

                ' This local time is shared by the date-time, system and simulation updates.
                ' Totals take their own fresh UTC time.
                Dim CurrentDate As Date = Date.Now

                'when the second has changed process the date time updates
                If m_LastDateTimeUpdateSecond <> CurrentDate.Second Then

                    'lock the Date Time Value Hash Table
                    'update master trend that is primarily used for alarms and other events driven by time changes
                    SyncLock FENREVELTags.hashTableOfDateTimeUpdates

                        'check to see if there is anything in the collections
                        If FENREVELTags.hashTableOfDateTimeUpdates.Count > 0 Then

                            'when the second has changed update the date time trends.
                            For Each OPCReceiverDelegate As DelegateCentralTimeUpdate In FENREVELTags.hashTableOfDateTimeUpdates.Values
                                Try
                                    OPCReceiverDelegate.Invoke(CurrentDate)
                                Catch ex As Exception
                                    'Ignore Exceptions
                                End Try
                            Next

                        End If

                    End SyncLock

                    'Proccess the system date time values collection
                    'lock the Date Time Value Hash Table
                    SyncLock FENREVELTags.hashTableOfSystemUpdates

                        'Check to see if there is anything in the collections
                        If FENREVELTags.hashTableOfSystemUpdates.Count > 0 Then

                            'When the second has changed update the date time trends.
                            For Each OPCReceiverDelegate As DelegateCentralTimeUpdate In FENREVELTags.hashTableOfSystemUpdates.Values
                                Try
                                    OPCReceiverDelegate.Invoke(CurrentDate)
                                Catch ex As Exception
                                    'Ignore Exceptions
                                End Try
                            Next

                        End If

                    End SyncLock

                    'Process the UTC date time totals values
                    'lock the Date Time Value Hash Table
                    SyncLock FENREVELTags.hashTableOfTotalUpdates

                        'Check to see if there is anything in the collections
                        If FENREVELTags.hashTableOfTotalUpdates.Count > 0 Then

                            Dim TotalUpdatesUTCDataTime As Date = Date.UtcNow

                            'When the second has changed update the date time trends.
                            For Each OPCReceiverDelegate As DelegateCentralTimeUpdate In FENREVELTags.hashTableOfTotalUpdates.Values
                                Try
                                    OPCReceiverDelegate.Invoke(TotalUpdatesUTCDataTime)
                                Catch ex As Exception
                                    'Ignore Exceptions
                                End Try
                            Next

                        End If

                    End SyncLock

                    'set last update second to be the current second
                    m_LastDateTimeUpdateSecond = CurrentDate.Second

                End If

                'Process Simulation Date Time Based Values "SimuMTime"
                SyncLock FENREVELTags.hashTableOfSimulationUpdates

                    'Check to see if there is anything in the collection
                    If FENREVELTags.hashTableOfSimulationUpdates.Count > 0 Then

                        'Adjust the date time if using UTC timestamps
                        If TimeStampIsUTC Then
                            ' The simulation receives the same instant converted to UTC. This
                            ' happens after the second check above has used local time. Simulation
                            ' delegates run every cycle, not only when the second changes.
                            CurrentDate = CurrentDate.ToUniversalTime()
                        End If

                        'When the second has changed update the date time trends.
                        For Each mvModuleCommonReceiverDelegate As DelegateCentralTimeUpdate In FENREVELTags.hashTableOfSimulationUpdates.Values
                            Try
                                mvModuleCommonReceiverDelegate.Invoke(CurrentDate)
                            Catch
                                'Ignore Exceptions
                            End Try
                        Next

                    End If

                End SyncLock

            Catch
                'Ignore Exceptions as this section times downs values related to Time
                'Also runs the time alarm calculations
            End Try

            m_LastIndexInProcessValues = 22

            Try
                'Process Trends - Process Trend Values - No real time processing
                'Put here to save CPU (execution cycles) of Process Values.
                'Attention: Trends are executed out of phase to guarantee smooth CPU utilization or 
                '           execution load.

                ProcessTrendsCount += 1
                ' Trend values and chart sends happen only on every ProcessTrendsCountTarget-th
                ' cycle.
                If ProcessTrendsCount >= ProcessTrendsCountTarget Then

                    ProcessTrendsCount = 0

                    FENREVELTrends.ProcessTrendValues(ProcessValuesDate)

                    m_LastIndexInProcessValues = 23

                    'Send Trend Data to Remote Trend Displays.

                    'Reset the Step Index for the event log
                    m_LastIndexInProcessValuesStep23 = 0

                    'Prepare the chart data for sending
                    m_LastIndexInProcessValuesStep23 = 1
                    ' This must run before the loop, which reads SendReady and SendArray from each
                    ' chart.
                    FENREVELTrends.TrendDataForCharts.PrepareSendData()

                    'Send trend data based on the chart instances that are active and registered with data samples
                    m_LastIndexInProcessValuesStep23 = 2
                    Try

                        m_LastIndexInProcessValuesStep23 = 4

                        ' An exception from any chart ends the loop. The remaining charts wait for
                        ' the next trend cycle.
                        For Each kvp As KeyValuePair(Of String, Object) In FENREVELTrends.TrendDataForCharts.m_colChartInstanceGUIDs

                            Dim objChartDataPens As ClassChartDataPens = CType(kvp.Value, ClassChartDataPens)

                            If Not objChartDataPens Is Nothing Then

                                m_LastIndexInProcessValuesStep23 = 5

                                If objChartDataPens.SendReady Then

                                    m_LastIndexInProcessValuesStep23 = 6

                                    'Broadcast the message
                                    FENREVELTrends.BroadcastTrendData(objChartDataPens.SendArray, False, kvp.Key)

                                    m_LastIndexInProcessValuesStep23 = 7

                                End If

                            End If

                        Next

                        m_LastIndexInProcessValuesStep23 = 8

                        m_LastIndexInProcessValuesStep23 = 9

                        m_LastIndexInProcessValuesStep23 = 10

                    Catch ex As Exception

                        m_LastIndexInProcessValuesStep23 = 11

                        'Ignore Exceptions

                    End Try

                    m_LastIndexInProcessValuesStep23 = 12

                    m_LastIndexInProcessValuesStep23 = 13

                    m_LastIndexInProcessValuesStep23 = 14

                End If

                m_LastIndexInProcessValuesStep23 = 15

            Catch ex As Exception

                'Ignore Exceptions

                m_LastIndexInProcessValuesStep23 = 16

            End Try

            m_LastIndexInProcessValuesStep23 = 17

            m_LastIndexInProcessValues = 24

            Try

                'Process the History Trend Data Queue
                Dim arrayofData As Object()
                ' Queued history results are all broadcast on every running cycle, whatever the
                ' trend counter says.
                Do While m_HistoryDataResultsQueue.TryDequeue(arrayofData)

                    FENREVELTrends.BroadcastTrendData(arrayofData, True, "")

                Loop

                m_LastIndexInProcessValues = 25

            Catch ex As Exception

                'Ignore Exceptions

            End Try

            m_LastIndexInProcessValues = 26

            m_LastIndexInProcessValuesStep26 = 1
            Try

                m_LastIndexInProcessValuesStep26 = 3

                m_LastIndexInProcessValuesStep26 = 4

            Catch ex As Exception

                'Ignore Exceptions

            End Try

            m_LastIndexInProcessValuesStep26 = 20

            m_LastIndexInProcessValues = 27

            'Dequeue tag write values
            'Process master write values
            Try

                'Create the arrays of multiple values
                Dim arrayofRetValues() As ClassWriteValue = {}         'Regular Write, Write With TimeStamps and Write With Events
                Dim arrayofRetValuesWithGuid() As ClassWriteValueWithGuid = {}     'Regular Write Of Value With Guid
                Dim arrayofRetValuesWithResults() As ClassWriteValueWithResult = {}     'Write With Results, with or without TimeStamps

                'Write value to the OPC server
                Dim iReadWriteIndex As Integer

                Dim arrayTagNames(-1) As String
                Dim arrayTagValues(-1) As Object
                Dim arrayincludeQuality(-1) As Boolean
                Dim arrayQualities(-1) As Short

                Dim arrayTagTimeStamps(-1) As Date

                Dim arrayEventDescriptions(-1) As String
                Dim arrayEventSeverities(-1) As Integer
                Dim arrayEventGroups(-1) As String

                Dim arrayOperatorNames(-1) As String
                Dim arrayEncryptedPasswords(-1) As String

                'delayed reset values
                'process delayed reset values, if any
                'check to see if there are any delayed values that have expired that also need to be set
                SyncLock resetValueDelayQueue

                    'check to see if there are currently values in the delay queue
                    If resetValueDelayQueue.Count > 0 Then

                        Dim dtUTCNow As Date = Date.UtcNow

                        'create a list to hold keys that need to be cleared if they have expired
                        Dim listOfKeys As New List(Of Object)()

                        'for each item in the queue, add each key that has passed its set time
                        For Each resetval As KeyValuePair(Of String, Object) In resetValueDelayQueue

                            ' Each value must be a Date in UTC, because it is compared with
                            ' Date.UtcNow. A non-Date value throws here, and the outer Catch then
                            ' skips every write kind for this cycle.
                            If CType(resetval.Value, Date) <= dtUTCNow Then

                                'add the child to the list
                                listOfKeys.Add(resetval.Key)

                                'add a write value for this child
                                FENREVELWriteTagValues.AddWriteValue(resetval.Key, False)

                            End If

                        Next

                        'if there are any keys found then remove them from the delay queue
                        If listOfKeys.Count > 0 Then

                            For Each fqchild As String In listOfKeys

                                resetValueDelayQueue.Remove(fqchild)

                            Next

                        End If

                    End If

                End SyncLock

                Dim count As Integer

                Dim OPCUAWriteData() As ClassOPCUAWriteData

                'Fill the array with values from the non timestamped queue
                Dim listofRetValues As New List(Of ClassWriteValue)
                Dim writevals As ClassWriteValue
                ' Write kinds are sent in a fixed order: plain, with Guid, with result,
                ' time-stamped, time-stamped with result, then events. Each kind goes as one batch
                ' per cycle.
                Do While FENREVELWriteTagValues.writeValueQueue.TryDequeue(writevals)

                    listofRetValues.Add(writevals)

                Loop

                arrayofRetValues = listofRetValues.ToArray()
                count = arrayofRetValues.Length

                m_LastIndexInProcessValues = 28

                'Write the values out to the driver queue
                If count > 0 Then

                    m_LastIndexInProcessValues = 29

                    'Size the arrays
                    ReDim arrayOperatorNames(count - 1)
                    ReDim arrayEncryptedPasswords(count - 1)
                    ReDim arrayTagNames(count - 1)
                    ReDim arrayTagValues(count - 1)
                    ReDim arrayincludeQuality(count - 1)
                    ReDim arrayQualities(count - 1)

                    'Copy the values to the array
                    For iReadWriteIndex = 0 To count - 1

                        arrayTagNames(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).Tag
                        arrayTagValues(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).Value
                        arrayincludeQuality(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).IncludeQuality
                        arrayQualities(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).OPCQuality

                        arrayOperatorNames(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).OperatorName
                        arrayEncryptedPasswords(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).EncryptedPassword

                    Next

                    'Call the Tag Write Process
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceWriteQueue
                        FENREVELWriteTagValues.WriteTagValuesProcess(arrayOperatorNames, arrayEncryptedPasswords, arrayTagNames, arrayTagValues, arrayincludeQuality, arrayQualities, False)
                    End SyncLock


                End If

                'Fill the array with values from the Guid queue
                Dim listofRetValuesWithGuid As New List(Of ClassWriteValueWithGuid)
                Dim writevalswg As ClassWriteValueWithGuid
                Do While FENREVELWriteTagValues.writeValueWithGuidQueue.TryDequeue(writevalswg)

                    listofRetValuesWithGuid.Add(writevalswg)

                Loop

                arrayofRetValuesWithGuid = listofRetValuesWithGuid.ToArray()
                count = arrayofRetValuesWithGuid.Length

                'Write the values out to the driver queue
                If count > 0 Then

                    'Size the arrays
                    ReDim arrayOperatorNames(count - 1)
                    ReDim arrayEncryptedPasswords(count - 1)
                    ReDim arrayTagNames(count - 1)
                    ReDim arrayTagValues(count - 1)
                    ReDim OPCUAWriteData(count - 1)

                    'Copy the values to the array
                    For iReadWriteIndex = 0 To count - 1

                        arrayTagNames(iReadWriteIndex) = arrayofRetValuesWithGuid(iReadWriteIndex).Tag
                        arrayTagValues(iReadWriteIndex) = arrayofRetValuesWithGuid(iReadWriteIndex).Value
                        OPCUAWriteData(iReadWriteIndex) = arrayofRetValuesWithGuid(iReadWriteIndex).TheOPCUAWriteData

                        arrayOperatorNames(iReadWriteIndex) = arrayofRetValuesWithGuid(iReadWriteIndex).OperatorName
                        arrayEncryptedPasswords(iReadWriteIndex) = arrayofRetValuesWithGuid(iReadWriteIndex).EncryptedPassword

                    Next

                    'Call the Tag Write Process
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceWriteQueue
                        FENREVELWriteTagValues.WriteTagValuesWithGuidProcess(arrayOperatorNames, arrayEncryptedPasswords, arrayTagNames, arrayTagValues, OPCUAWriteData, False)
                    End SyncLock


                End If

                'Fill the array with values from the results queue
                Dim listofRetValuesWithResults As New List(Of ClassWriteValueWithResult)
                Dim writevalwr As ClassWriteValueWithResult
                Do While FENREVELWriteTagValues.writeValueWithResultQueue.TryDequeue(writevalwr)

                    listofRetValuesWithResults.Add(writevalwr)

                Loop

                arrayofRetValuesWithResults = listofRetValuesWithResults.ToArray()
                count = arrayofRetValuesWithResults.Length

                'Write the values out to the driver queue
                If count > 0 Then

                    'Size the arrays
                    ReDim arrayOperatorNames(count - 1)
                    ReDim arrayEncryptedPasswords(count - 1)
                    ReDim arrayTagNames(count - 1)
                    ReDim arrayTagValues(count - 1)
                    Dim IndexValues() As Integer
                    ReDim IndexValues(count - 1)
                    Dim WriteTagGUIDs() As String
                    ReDim WriteTagGUIDs(count - 1)

                    'Copy the values to the array
                    For iReadWriteIndex = 0 To count - 1

                        arrayTagNames(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).Tag
                        arrayTagValues(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).Value
                        IndexValues(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).WriteIndex
                        WriteTagGUIDs(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).WriteTagsGuid

                        arrayOperatorNames(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).OperatorName
                        arrayEncryptedPasswords(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).EncryptedPassword

                    Next

                    'Call the Tag Write Process
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceWriteQueue
                        FENREVELWriteTagValues.WriteTagValuesWithResultProcess(arrayOperatorNames, arrayEncryptedPasswords, arrayTagNames, arrayTagValues, IndexValues, WriteTagGUIDs, False)
                    End SyncLock


                End If

                m_LastIndexInProcessValues = 30

                'Fill the array with values from the timestamped queue
                Dim listofRetValuesWithTimeStamps As New List(Of ClassWriteValue)
                Dim writevalsts As ClassWriteValue
                Do While FENREVELWriteTagValues.writeValueQueueWithTimeStamps.TryDequeue(writevalsts)

                    listofRetValuesWithTimeStamps.Add(writevalsts)

                Loop

                arrayofRetValues = listofRetValuesWithTimeStamps.ToArray()
                count = arrayofRetValues.Length

                If count > 0 Then

                    m_LastIndexInProcessValues = 31

                End If

                m_LastIndexInProcessValues = 32

                'Write the values out to the driver queue
                If count > 0 Then

                    m_LastIndexInProcessValues = 33

                    'Size the arrays
                    ReDim arrayOperatorNames(count - 1)
                    ReDim arrayEncryptedPasswords(count - 1)
                    ReDim arrayTagNames(count - 1)
                    ReDim arrayTagValues(count - 1)
                    ReDim arrayincludeQuality(count - 1)
                    ReDim arrayQualities(count - 1)
                    ReDim arrayTagTimeStamps(count - 1)

                    'Copy the values to the array
                    For iReadWriteIndex = 0 To count - 1

                        arrayTagNames(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).Tag
                        arrayTagValues(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).Value
                        arrayincludeQuality(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).IncludeQuality
                        arrayQualities(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).OPCQuality
                        arrayTagTimeStamps(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).TimeStamp

                        arrayOperatorNames(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).OperatorName
                        arrayEncryptedPasswords(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).EncryptedPassword

                    Next

                    'Call the Tag Write Process
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceWriteQueue
                        FENREVELWriteTagValues.WriteTagValuesProcess(arrayOperatorNames, arrayEncryptedPasswords, arrayTagNames, arrayTagValues, arrayTagTimeStamps, arrayincludeQuality, arrayQualities, False)
                    End SyncLock


                End If

                m_LastIndexInProcessValues = 30

                'Fill the array with values from the timestamped results queue
                Dim listofRetValuesWithTimeStampsWithResults As New List(Of ClassWriteValueWithResult)
                Dim writevalswrts As ClassWriteValueWithResult
                Do While FENREVELWriteTagValues.writeValueQueueWithResultsWithTimeStamps.TryDequeue(writevalswrts)

                    listofRetValuesWithTimeStampsWithResults.Add(writevalswrts)

                Loop

                arrayofRetValuesWithResults = listofRetValuesWithTimeStampsWithResults.ToArray()
                count = arrayofRetValuesWithResults.Length

                If count > 0 Then

                    m_LastIndexInProcessValues = 31

                End If

                m_LastIndexInProcessValues = 32

                'Write the values out to the driver queue
                If count > 0 Then

                    m_LastIndexInProcessValues = 33

                    'Size the arrays
                    ReDim arrayOperatorNames(count - 1)
                    ReDim arrayEncryptedPasswords(count - 1)
                    ReDim arrayTagNames(count - 1)
                    ReDim arrayTagValues(count - 1)
                    Dim IndexValues() As Integer
                    ReDim IndexValues(count - 1)
                    Dim WriteTagGUIDs() As String
                    ReDim WriteTagGUIDs(count - 1)
                    ReDim arrayTagTimeStamps(count - 1)

                    'Copy the values to the array
                    For iReadWriteIndex = 0 To count - 1

                        arrayTagNames(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).Tag
                        arrayTagValues(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).Value
                        IndexValues(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).WriteIndex
                        WriteTagGUIDs(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).WriteTagsGuid
                        arrayTagTimeStamps(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).TimeStamp

                        arrayOperatorNames(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).OperatorName
                        arrayEncryptedPasswords(iReadWriteIndex) = arrayofRetValuesWithResults(iReadWriteIndex).EncryptedPassword

                    Next

                    'Call the Tag Write Process
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceWriteQueue
                        FENREVELWriteTagValues.WriteTagValuesWithResultWithTimestampsProcess(arrayOperatorNames, arrayEncryptedPasswords, arrayTagNames, arrayTagValues, arrayTagTimeStamps, IndexValues, WriteTagGUIDs, False)
                    End SyncLock


                End If

                m_LastIndexInProcessValues = 34

                'Fill the array with values from the Events queue
                Dim listofRetValuesWithEvents As New List(Of ClassWriteValue)
                Dim writevalse As ClassWriteValue
                Do While FENREVELWriteTagValues.writeValueQueueWithEventData.TryDequeue(writevalse)

                    listofRetValuesWithEvents.Add(writevalse)

                Loop

                arrayofRetValues = listofRetValuesWithEvents.ToArray()
                count = arrayofRetValues.Length

                If count > 0 Then

                    m_LastIndexInProcessValues = 35

                End If

                m_LastIndexInProcessValues = 36

                'Write the values out to the driver queue
                If count > 0 Then

                    m_LastIndexInProcessValues = 37

                    'Size the arrays
                    ReDim arrayOperatorNames(count - 1)
                    ' Event writes carry no password array. This WriteTagValuesProcess overload
                    ' takes operator names only.
                    ReDim arrayTagNames(count - 1)
                    ReDim arrayTagValues(count - 1)
                    ReDim arrayincludeQuality(count - 1)
                    ReDim arrayQualities(count - 1)
                    ReDim arrayTagTimeStamps(count - 1)

                    Dim arrayHasTimeStamp(count - 1) As Boolean
                    ReDim arrayEventDescriptions(count - 1)
                    ReDim arrayEventSeverities(count - 1)
                    ReDim arrayEventGroups(count - 1)

                    'Copy the values to the array
                    For iReadWriteIndex = 0 To count - 1

                        arrayTagNames(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).Tag
                        arrayTagValues(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).Value
                        arrayincludeQuality(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).IncludeQuality
                        arrayQualities(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).OPCQuality
                        arrayHasTimeStamp(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).HasTimeStamp
                        arrayTagTimeStamps(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).TimeStamp

                        arrayEventDescriptions(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).EventDescription
                        arrayEventSeverities(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).EventPriority
                        arrayEventGroups(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).EventGroup

                        arrayOperatorNames(iReadWriteIndex) = arrayofRetValues(iReadWriteIndex).OperatorName

                    Next

                    'Call the Tag Write Process
                    SyncLock DriverInterfaceManager.Instance.DriverInterfaceWriteQueue
                        FENREVELWriteTagValues.WriteTagValuesProcess(arrayOperatorNames, arrayTagNames, arrayTagValues, arrayHasTimeStamp, arrayTagTimeStamps, arrayEventDescriptions, arrayEventSeverities, arrayEventGroups, arrayincludeQuality, arrayQualities, False)
                    End SyncLock


                End If

            Catch ex As Exception

                'Ignore Exceptions

            End Try

            m_LastIndexInProcessValues = 38

            m_LastIndexInProcessValues = 42

            m_LastIndexInProcessValues = 45

        Catch ex As Exception

            ' Only the message is logged, and only when error logging is on.
            If FENREVELLogs.m_LogErrors Then
                FENREVELLogs.LogError("ModuleCommon: ProcessValues: Main Exception: " & ex.Message)
            End If

        End Try

    End Sub

#End Region

#Region "Module Common Main Loop"

    ''' <summary>
    ''' This runs only when NeedsToUpdateProcessAffinity is set, and it clears that flag first. The
    ''' mask is applied only if the on/off setting, or the mask while enabled, differs from what was
    ''' last recorded. When disabled, every available core is selected.
    ''' </summary>
    Friend Sub CheckToUpdateProcessAffinity()

        'Check for Update Process Affinity NeedToUpdateProcessAffinity()
        If NeedsToUpdateProcessAffinity Then

            'Only One time Update to Processor Affinity
            NeedsToUpdateProcessAffinity = False
            Dim isAffinitySet As Boolean = SetProcessAffinity

            ' The mask is read once, so the comparison, the applied value and the stored previous
            ' mask all match.
            Dim tagaValue As Long = ProcessAffinityMask

            Try
                'Changed
                Dim hasChanged As Boolean = False

                If isAffinitySet <> m_PrevSetProcessorAffinity Then

                    hasChanged = True

                Else

                    If isAffinitySet AndAlso
                       tagaValue <> m_PrevAffinityMask Then

                        hasChanged = True

                    End If

                End If

                If hasChanged Then

                    ' A zero or negative configured mask is replaced by Long.MaxValue, which sets
                    ' every bit except the sign bit.
                    If tagaValue < 1 Then

                        tagaValue = Long.MaxValue

                    End If

                    Dim newMask As Long

                    If isAffinitySet Then

                        newMask = tagaValue

                    Else

                        'Get Number of Available Processors
                        Dim iNumCores As Integer = Environment.ProcessorCount

                        'Set the affinity mask (bitmask for CPUs, e.g., 0b11 for CPUs 0 and 1)
                        Dim affinityMask As Long = 0
                        ' Each core adds its own bit, so 4 cores give 1 + 2 + 4 + 8 = 15 (0b1111).
                        ' With 64 cores the sum reaches -1 because the sign bit is set, and the
                        ' newMask > 0 check below then leaves the affinity unchanged.
                        For iCore As Integer = 0 To iNumCores - 1

                            affinityMask = affinityMask + (1L << iCore)

                        Next

                        'Set the AffinityMask
                        newMask = affinityMask

                    End If

                    Try

                        'Set the Processor Affinity
                        If newMask > 0 Then

                            'Set the process affinity to the selected cores
                            System.Diagnostics.Process.GetCurrentProcess().ProcessorAffinity = CType(newMask, IntPtr)

                        End If

                    Catch exAffinity As Exception
                        If FENREVELLogs.m_LogErrors Then
                            FENREVELLogs.LogError("ModuleCommon: CheckToUpdateProcessAffinity: Exception: " & exAffinity.Message)
                        End If
                    End Try

                End If

            Catch ex As Exception
                If FENREVELLogs.m_LogErrors Then
                    FENREVELLogs.LogError("ModuleCommon: CheckToUpdateProcessAffinity: Main Exception: " & ex.Message)
                End If
            End Try
            ' The previous setting and mask are stored even when applying the mask failed. A
            ' failed attempt is therefore not repeated until either the setting or the mask
            ' changes.
            m_PrevSetProcessorAffinity = isAffinitySet
            m_PrevAffinityMask = tagaValue

        End If

    End Sub

    ''' <summary>
    ''' This only raises m_HostTagChanged; no other work is done here.
    ''' </summary>
    Friend Sub HostTagChanged()

        m_HostTagChanged = True


    End Sub

#End Region

End Module
