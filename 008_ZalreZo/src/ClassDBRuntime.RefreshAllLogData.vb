' Rebuilds a logging group's runtime state and its tag subscriptions, and aligns timestamps to
' update-rate boundaries. RefreshRemoteLogging only raises the refresh-needed flag and cause 07.
' RefreshAllLogData reports and clears the seven cause flags, then flushes pending continuous
' values through SendLogData before resetting the shared buffers and queues. It then builds tag
' lists for the current logging type and registers them with OASClientTags and OASDataLog. Last,
' it sizes m_DataToWriteArray and writes its header slots. GetBaseDate is a standalone helper that
' floors a timestamp to the start of its update-rate period.
Option Explicit On

Partial Public Class ClassDBRuntime








    'ContinuousNarrowLogging

    'EventDrivenWideNarrow

    'Snapshot

    Friend Sub RefreshRemoteLogging()
        ' Requests a refresh without running it; RefreshAllLogData later writes cause 07 to the
        ' transaction log and resets it to False.
        RefreshAllLogDataNeeded = True
        RefreshAllLogCause07 = True
    End Sub

    ''' <summary>
    ''' UpdateRate is in milliseconds; the result is TimeStamp floored to the start of the current
    ''' UpdateRate period, counted from the top of the second, minute, hour or day.
    ''' </summary>
    Private Function GetBaseDate(TimeStamp As Date, UpdateRate As Double) As Date
        Try
            Dim BaseTime As Date
            Dim span As TimeSpan
            Dim UpdateRateInSeconds As Integer
            Dim UpdateRateInMinutes As Integer
            Dim UpdateRateInHours As Integer

            ' CType from Double to Integer rounds to the nearest whole number, ties to even: 1500
            ' ms gives 2 seconds and 2500 ms also gives 2. Each branch below uses only the unit
            ' that is at least 1 for its range, so its Mod never divides by zero.
            UpdateRateInSeconds = CType(UpdateRate / 1000, Integer)
            UpdateRateInMinutes = CType(UpdateRate / (1000 * 60), Integer)
            UpdateRateInHours = CType(UpdateRate / (1000 * 60 * 60), Integer)

            ' Zero, negative and sub-second rates all truncate to the whole second: 10:23:47.250
            ' becomes 10:23:47.000.
            If UpdateRate <= 1000 Then
                'Less or Equal 1 second
                span = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseTime = TimeStamp.Subtract(span)
                ' Logs "Main OK" only on the first success after an exception set the flag, so
                ' recovery is reported once and not on every call.
                If m_SystemErrorProcess24 Then
                    m_SystemErrorProcess24 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 024", 24, "ClassDBRuntime: GetBaseDate: Main OK", False, False, "")
                End If
                GetBaseDate = BaseTime
            ElseIf UpdateRate <= (1000 * 60) Then
                'Less or Equal 1 minutes
                BaseTime = TimeStamp
                ' Example for 15000 ms: 10:23:47.250 has 47 Mod 15 = 2, so 2 s are removed here
                ' and 0.25 s of ticks just below, giving 10:23:45.000.
                span = TimeSpan.FromSeconds(TimeStamp.Second Mod UpdateRateInSeconds)
                BaseTime = BaseTime.Subtract(span)
                ' Ticks Mod TicksPerSecond is below 10,000,000, so CInt cannot overflow.
                span = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseTime = BaseTime.Subtract(span)
                If m_SystemErrorProcess24 Then
                    m_SystemErrorProcess24 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 024", 24, "ClassDBRuntime: GetBaseDate: Main OK", False, False, "")
                End If
                GetBaseDate = BaseTime
            ElseIf UpdateRate <= (1000 * 60 * 60) Then
                'Less or Equal 1 hour
                BaseTime = TimeStamp
                ' Example for 5 minutes: 10:23:47.250 loses 23 Mod 5 = 3 minutes, then 47 s, then
                ' the fraction, giving 10:20:00.000. Offsets restart at minute 0 of each hour.
                span = TimeSpan.FromMinutes(TimeStamp.Minute Mod UpdateRateInMinutes)
                BaseTime = BaseTime.Subtract(span)
                span = TimeSpan.FromSeconds(TimeStamp.Second)
                BaseTime = BaseTime.Subtract(span)
                span = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseTime = BaseTime.Subtract(span)
                If m_SystemErrorProcess24 Then
                    m_SystemErrorProcess24 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 024", 24, "ClassDBRuntime: GetBaseDate: Main OK", False, False, "")
                End If
                GetBaseDate = BaseTime
            Else
                'More than 1 hour
                BaseTime = TimeStamp
                ' Example for 2 hours: 13:40:10 loses 13 Mod 2 = 1 hour plus the minutes and
                ' seconds, giving 12:00:00. Offsets restart at midnight.
                span = TimeSpan.FromHours(TimeStamp.Hour Mod UpdateRateInHours)
                BaseTime = BaseTime.Subtract(span)
                span = TimeSpan.FromMinutes(TimeStamp.Minute)
                BaseTime = BaseTime.Subtract(span)
                span = TimeSpan.FromSeconds(TimeStamp.Second)
                BaseTime = BaseTime.Subtract(span)
                span = TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod TimeSpan.TicksPerSecond))
                BaseTime = BaseTime.Subtract(span)
                If m_SystemErrorProcess24 Then
                    m_SystemErrorProcess24 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 024", 24, "ClassDBRuntime: GetBaseDate: Main OK", False, False, "")
                End If
                GetBaseDate = BaseTime
            End If
        Catch ex As Exception
            ' On any exception the error is logged with a stack frame and the unaltered TimeStamp
            ' is returned, so callers always receive a date.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 024", 24, "ClassDBRuntime: GetBaseDate: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess24 = True
            GetBaseDate = TimeStamp
        End Try
    End Function

    ''' <summary>
    ''' Resets buffers and re-subscribes tags for the current logging type. FullRefresh also empties
    ''' the cached data-change values.
    ''' </summary>
    Private Sub RefreshAllLogData(FullRefresh As Boolean)

        ' Runs while logging is active, while items are kept on scan, or for continuous types once
        ' the runtime has started at least once; otherwise the call does nothing.
        If m_LoggingActive = True Or m_KeepItemsOnScanWhenDisabled Or (m_RuntimeHasBeenStartAtLeastOnce And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then
            Try
                ' The transaction entry is written only when data-log transactions are enabled and
                ' the group filter is empty or names this group.
                If OASLogs.m_LogTransactionsDataLog Then
                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = m_Name Then
                        OASLogs.LogCustomString(m_Name, "ClassDBRuntime:RefreshAllLogData FullRefresh: " & FullRefresh.ToString & vbCrLf & " Cause 01: " & Me.RefreshAllLogCause01.ToString & vbCrLf & " Cause 02: " & Me.RefreshAllLogCause02.ToString & vbCrLf & " Cause 03: " & Me.RefreshAllLogCause03.ToString & vbCrLf & " Cause 04: " & Me.RefreshAllLogCause04.ToString & vbCrLf & " Cause 05: " & Me.RefreshAllLogCause05.ToString & vbCrLf & " Cause 06: " & Me.RefreshAllLogCause06.ToString & vbCrLf & " Cause 07: " & Me.RefreshAllLogCause07.ToString)
                    End If
                End If

                ' Causes are cleared after they are logged, so the next entry shows only causes
                ' raised since this refresh.
                Me.RefreshAllLogCause01 = False
                Me.RefreshAllLogCause02 = False
                Me.RefreshAllLogCause03 = False
                Me.RefreshAllLogCause04 = False
                Me.RefreshAllLogCause05 = False
                Me.RefreshAllLogCause06 = False
                Me.RefreshAllLogCause07 = False
                If FullRefresh Then
                    SyncLock m_DataChangeTagValuesHashtable
                        m_DataChangeTagValuesHashtable.Clear()
                    End SyncLock
                    SyncLock m_DataChangeRowTagValuesHashtable
                        ' The row-value table is cleared only for types other than Continuous,
                        ' ContinuousNarrow and Snapshot; those three keep their cached row values
                        ' across a full refresh.
                        If Not m_LoggingType = LoggingTypeTypes.Continuous _
                            And Not m_LoggingType = LoggingTypeTypes.ContinuousNarrow _
                            And Not m_LoggingType = LoggingTypeTypes.Snapshot Then
                            m_DataChangeRowTagValuesHashtable.Clear()
                        End If
                    End SyncLock

                End If

                Dim TagArray() As String
                Dim NodeAndTagArray() As String

                Dim NewDataChangeTagsHashtable As New Dictionary(Of String, Object)
                Dim EventDrivenTagsArray As New List(Of Object)
                Dim EventDrivenTagsArrayLegacy As New List(Of Object)

                Dim LogTransactions As Boolean = False

                Dim i As Integer

                Dim DBLoggingType As LoggingTypeTypes
                DBLoggingType = m_LoggingType

                Dim Index As Integer
                Dim NumberOfTagsPerField As Integer
                Dim NodeAndTag As String
                Dim Row As Integer


                ' Pending continuous values must be sent before the row and column counts are
                ' zeroed just below and the buffers are replaced. That send uses the previous
                ' layout and m_LastDateTime.
                If m_LoggingType = LoggingTypeTypes.Continuous _
                Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow _
                Or m_LoggingType = LoggingTypeTypes.Snapshot Then
                    If m_NumberOfContinuousValues > 0 AndAlso m_LastDateTimeIsSet Then
                        SendLogData(m_LastDateTime, m_NumberOfEventDrivenRowsPerEvent, m_NumberOfEventDrivenColumnsPerEvent, m_LoggingType, False, False, True)
                    End If
                End If

                m_NumberOfEventDrivenRowsPerEvent = 0
                m_NumberOfEventDrivenColumnsPerEvent = 0

                ' Every write buffer and queue starts empty here. The branches below then resize
                ' them only when at least one tag was found.
                ReDim m_DataToWriteArray(-1)
                SyncLock m_UpdateQueue
                    m_UpdateQueue = New Collections.Concurrent.ConcurrentQueue(Of Object)
                End SyncLock
                m_AtLeaseOneRecordContainsUpdate = False
                m_DataToWriteQueue = New Collections.Concurrent.ConcurrentQueue(Of Object)
                ReDim m_DataToWriteRow(-1)
                m_DataToWriteRowCount = 0
                ' Each refresh stamps a new index into header slot 1 of m_DataToWriteArray. The
                ' index wraps back to 1 on reaching Int32.MaxValue.
                m_MatchingIndex += 1
                If m_MatchingIndex >= Int32.MaxValue Then
                    m_MatchingIndex = 1
                End If

                ' Data-change types only subscribe to their alias tags; no row layout or write
                ' buffer is built for them.
                If m_LoggingType = LoggingTypeTypes.DataChangeNarrow _
                    Or m_LoggingType = LoggingTypeTypes.Merlin Then
                    If m_DataChangeTagsWithAlias.GetLength(0) > 0 Then
                        ReDim TagArray(m_DataChangeTagsWithAlias.GetLength(0) - 1)
                        Dim PopulateQueryString As Boolean = False
                        Dim AddTagQueryString As Boolean = False
                        ' The query-string tag is appended only if it is not already among the
                        ' alias tags. Aliases A and B with query tag Q give A, B, Q, while aliases
                        ' A and Q give A, Q.
                        If m_UpdateWithQueryString And m_UseTagValueForQueryString Then
                            If Not m_TagForQueryString = "" Then
                                PopulateQueryString = True
                                AddTagQueryString = True
                            End If
                        End If
                        For i = 0 To m_DataChangeTagsWithAlias.GetLength(0) - 1
                            TagArray(i) = m_DataChangeTagsWithAlias(i).TagName
                            If PopulateQueryString = True Then
                                If TagArray(i) = m_TagForQueryString Then
                                    AddTagQueryString = False
                                    PopulateQueryString = False
                                End If
                            End If
                        Next
                        If AddTagQueryString = True Then
                            ' Grows the array by one element, keeping existing names, to hold the
                            ' query-string tag.
                            ReDim Preserve TagArray(TagArray.GetLength(0) + 1 - 1)
                            TagArray(TagArray.GetLength(0) - 1) = m_TagForQueryString
                        End If
                        OASClientTags.RefreshTagsOnDataChangeClientTags(TagArray)
                    End If
                Else
                    ' ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    ' EventDriven & Continuous Logging or Snapshot or Eventdriven Snapshot
                    Dim TempTagsHashTable As New Dictionary(Of String, Object)

                    NumberOfTagsPerField = 0
                    LogTransactions = False

                    m_EventDrivenTagIndexes.Clear()

                    ' Event-driven and snapshot types need a trigger tag. Without one,
                    ' LogTransactions stays False, no field tags are gathered and
                    ' NumberOfTagsPerField stays 0, so the buffer setup below is skipped.
                    ' Continuous types always proceed.
                    If DBLoggingType = LoggingTypeTypes.EventDriven Or DBLoggingType = LoggingTypeTypes.EventDrivenNarrow Or DBLoggingType = LoggingTypeTypes.Snapshot Then
                        If m_TagForEventDrivenLogging <> "" Then
                            TempTagsHashTable.Add(m_TagForEventDrivenLogging, m_TagForEventDrivenLogging)
                            LogTransactions = True
                        End If
                    Else
                        LogTransactions = True
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If m_UpdateWithQueryString And m_UseTagValueForQueryString Then
                        If Not m_TagForQueryString = "" Then
                            If Not TempTagsHashTable.ContainsKey(m_TagForQueryString) Then
                                TempTagsHashTable.Add(m_TagForQueryString, m_TagForQueryString)
                            End If
                        End If
                    End If

                    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                    If LogTransactions = True Then
                        Dim ClientTagsNames As New List(Of String)
                        Dim RemoteSCADATagsNamesAndActiveStauts As New Dictionary(Of String, Object)
                        ' Narrow types give each alias tag its own row at column 0, so
                        ' NumberOfTagsPerField is 1 and Row ends equal to the alias count.
                        If DBLoggingType = LoggingTypeTypes.ContinuousNarrow Or DBLoggingType = LoggingTypeTypes.EventDrivenNarrow Then
                            If m_DataChangeTagsWithAlias.GetLength(0) > 0 Then
                                NumberOfTagsPerField = 1
                                ReDim NodeAndTagArray(m_DataChangeTagsWithAlias.GetLength(0) - 1)
                                Dim TagName As String
                                For i = 0 To m_DataChangeTagsWithAlias.GetLength(0) - 1
                                    Index = 0
                                    TagName = m_DataChangeTagsWithAlias(i).TagName
                                    If TagName <> "" Then
                                        ' Remote tags are those starting with "\\" or containing
                                        ' "RemoteSCADAHosting.". Each distinct source adds one
                                        ' ServiceTimeUpdate tag to monitor.
                                        If TagName.StartsWith("\\") Or TagName.Contains("RemoteSCADAHosting.") Then
                                            Dim NetworkNodeName As String
                                            Dim RemoteSCADAHost As String
                                            Dim RemoteSCADATagName As String

                                            GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(TagName, NetworkNodeName, RemoteSCADAHost, RemoteSCADATagName)

                                            Dim NodeAndQualifiedTagName As String
                                            NodeAndQualifiedTagName = NetworkNodeName
                                            ' Examples: node Srv1 with no host gives
                                            ' "\\Srv1\ServiceTimeUpdate"; localhost with host H
                                            ' gives "RemoteSCADAHosting.H.ServiceTimeUpdate"; node
                                            ' Srv1 with host H gives
                                            ' "\\Srv1\RemoteSCADAHosting.H.ServiceTimeUpdate".
                                            If RemoteSCADAHost = "" Then
                                                NodeAndQualifiedTagName = "\\" & NetworkNodeName & "\"
                                            Else
                                                If NetworkNodeName = "localhost" Then
                                                    NodeAndQualifiedTagName = "RemoteSCADAHosting." & RemoteSCADAHost & "."
                                                Else
                                                    NodeAndQualifiedTagName = "\\" & NetworkNodeName & "\RemoteSCADAHosting." & RemoteSCADAHost & "."
                                                End If
                                            End If
                                            If Not RemoteSCADATagsNamesAndActiveStauts.ContainsKey(NodeAndQualifiedTagName & "ServiceTimeUpdate") Then
                                                RemoteSCADATagsNamesAndActiveStauts.Add(NodeAndQualifiedTagName & "ServiceTimeUpdate", NodeAndQualifiedTagName & "ServiceTimeUpdate")
                                                ClientTagsNames.Add(NodeAndQualifiedTagName & "ServiceTimeUpdate")
                                            End If
                                        Else
                                            m_OneOrMoreLocalTags = True
                                        End If
                                    End If
                                    If Not TempTagsHashTable.ContainsKey(TagName) Then
                                        TempTagsHashTable.Add(TagName, TagName)
                                    End If
                                    ' A tag used in several positions keeps every position in one
                                    ' ClassColumnsAndRows entry. Only its first occurrence is
                                    ' added to ClientTagsNames, so each tag is monitored once.
                                    If m_EventDrivenTagIndexes.ContainsKey(TagName) Then
                                        CType(m_EventDrivenTagIndexes(TagName), ClassColumnsAndRows).AddRowAndColumn(Index, Row)
                                    Else
                                        m_EventDrivenTagIndexes.Add(TagName, New ClassColumnsAndRows(Index, Row))
                                        ClientTagsNames.Add(TagName)
                                    End If
                                    Row += 1
                                Next
                            End If
                        Else
                            ' Wide types make each DB field one row and each tag's position in
                            ' that field its column index. NumberOfTagsPerField becomes the
                            ' longest field's tag count: fields with 2, 3 and 1 tags give 3, and
                            ' Row ends at 3.
                            For Each DBField As ClassDBField In m_DBFieldsArray
                                Index = 0
                                TagArray = DBField.Tags
                                If TagArray.GetLength(0) > NumberOfTagsPerField Then
                                    NumberOfTagsPerField = TagArray.GetLength(0)
                                End If
                                For Index = 0 To TagArray.GetLength(0) - 1
                                    NodeAndTag = TagArray(Index)
                                    If NodeAndTag <> "" Then
                                        If NodeAndTag.StartsWith("\\") Or NodeAndTag.Contains("RemoteSCADAHosting.") Then
                                            Dim NetworkNodeName As String
                                            Dim RemoteSCADAHost As String
                                            Dim RemoteSCADATagName As String

                                            GetNetworkNodeAndRemoteSCADAHostAndTagFromTag(NodeAndTag, NetworkNodeName, RemoteSCADAHost, RemoteSCADATagName)

                                            Dim NodeAndQualifiedTagName As String
                                            NodeAndQualifiedTagName = NetworkNodeName
                                            If RemoteSCADAHost = "" Then
                                                NodeAndQualifiedTagName = "\\" & NetworkNodeName & "\"
                                            Else
                                                If NetworkNodeName = "localhost" Then
                                                    NodeAndQualifiedTagName = "RemoteSCADAHosting." & RemoteSCADAHost & "."
                                                Else
                                                    NodeAndQualifiedTagName = "\\" & NetworkNodeName & "\RemoteSCADAHosting." & RemoteSCADAHost & "."
                                                End If
                                            End If
                                            ' The ServiceTimeUpdate name is keyed by source, so
                                            ' many tags from one remote node add it only once.
                                            If Not RemoteSCADATagsNamesAndActiveStauts.ContainsKey(NodeAndQualifiedTagName & "ServiceTimeUpdate") Then
                                                RemoteSCADATagsNamesAndActiveStauts.Add(NodeAndQualifiedTagName & "ServiceTimeUpdate", NodeAndQualifiedTagName & "ServiceTimeUpdate")
                                                ClientTagsNames.Add(NodeAndQualifiedTagName & "ServiceTimeUpdate")

                                            End If
                                        Else
                                            m_OneOrMoreLocalTags = True
                                        End If
                                    End If
                                    If Not TempTagsHashTable.ContainsKey(NodeAndTag) Then
                                        TempTagsHashTable.Add(NodeAndTag, NodeAndTag)
                                    End If
                                    If m_EventDrivenTagIndexes.ContainsKey(NodeAndTag) Then
                                        CType(m_EventDrivenTagIndexes(NodeAndTag), ClassColumnsAndRows).AddRowAndColumn(Index, Row)
                                    Else
                                        m_EventDrivenTagIndexes.Add(NodeAndTag, New ClassColumnsAndRows(Index, Row))
                                        ClientTagsNames.Add(NodeAndTag)
                                    End If
                                Next
                                Row = Row + 1
                            Next
                        End If
                        ' All gathered names are registered under this connection instance's GUID,
                        ' including ServiceTimeUpdate names, which are not in TempTagsHashTable.
                        OASDataLog.AddDBTagsToMonitor(DBConnInstanceGUID, ClientTagsNames.ToArray)
                    End If
                    If m_LoggingType = LoggingTypeTypes.Continuous _
                    Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow _
                    Or m_LoggingType = LoggingTypeTypes.Snapshot Then
                        ' Continuous and snapshot types start each refresh with an empty snapshot
                        ' queue.
                        m_SnapshotQueue = New Collections.Concurrent.ConcurrentQueue(Of Object)
                    End If

                    ' Only when some tag was found does the group get a layout: rows per event is
                    ' NumberOfTagsPerField and columns per event is Row. For the wide example that
                    ' is 3 rows and 3 columns.
                    If NumberOfTagsPerField > 0 Then
                        m_NumberOfEventDrivenRowsPerEvent = NumberOfTagsPerField
                        m_NumberOfEventDrivenColumnsPerEvent = Row
                        m_NumberOfContinuousValues = 0
                        SyncLock m_UpdateQueue
                            m_UpdateQueue = New Collections.Concurrent.ConcurrentQueue(Of Object)
                        End SyncLock
                        m_AtLeaseOneRecordContainsUpdate = False

                        Dim DataStartRow As Integer

                        If m_LoggingType = LoggingTypeTypes.Continuous _
                        Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow _
                        Or m_LoggingType = LoggingTypeTypes.Snapshot Then
                            'Continuous Mode
                            ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows - 1 + ((m_NumberOfEventDrivenColumnsPerEvent + 1) * m_NumberOfEventDrivenRowsPerEvent))
                            DataStartRow = 0
                            m_LastDateTimeIsSet = False

                            Dim ExactDateTime As Date

                            ' Explicit UTC conversion wins over local conversion; with neither
                            ' set, TimeStampIsUTC decides which clock seeds m_LastLocalDateTime.
                            If m_ConvertTimestampsToUTC Then
                                ExactDateTime = Date.UtcNow
                            ElseIf m_ConvertTimestampsToLocalTime Then
                                ExactDateTime = Date.Now
                            Else
                                If TimeStampIsUTC Then
                                    ExactDateTime = Date.UtcNow
                                Else
                                    ExactDateTime = Date.Now
                                End If
                            End If
                            m_LastLocalDateTime = ExactDateTime
                            ' LastValuesArray becomes one array per row, each with a slot per
                            ' column, and every slot starts as Nothing.
                            ReDim LastValuesArray(m_NumberOfEventDrivenRowsPerEvent - 1)
                            For i = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                Dim TempArray() As Object
                                ReDim TempArray(m_NumberOfEventDrivenColumnsPerEvent - 1)
                                LastValuesArray(i) = TempArray
                            Next

                        Else
                            'Event Driven Mode
                            m_DataToWriteQueue = New Collections.Concurrent.ConcurrentQueue(Of Object)
                            m_DataToWriteRowCount = 0
                            ' One event row holds (1 + columns) * rows values. For 3 columns and 2
                            ' rows that is 8 elements, indexes 0 to 7.
                            ReDim m_DataToWriteRow(((1 + m_NumberOfEventDrivenColumnsPerEvent) * m_NumberOfEventDrivenRowsPerEvent) - 1)
                            ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows + ((1 + m_NumberOfEventDrivenColumnsPerEvent) * m_NumberOfEventDrivenRowsPerEvent) - 1)
                            ' Data starts after the header rows in event mode, while continuous
                            ' mode starts at 0.
                            DataStartRow = m_NumberOfEventDrivenRowsPerEvent
                        End If

                        ' Subscribes the union of the trigger tag, the query-string tag and every
                        ' field tag. The dictionary keys already exclude duplicates.
                        Dim TagsListToMonitor(TempTagsHashTable.Count - 1) As String
                        TempTagsHashTable.Keys.CopyTo(TagsListToMonitor, 0)
                        OASClientTags.RefreshTagsOnDataChangeClientTags(TagsListToMonitor)


                        ' Header slots 0 to 4 hold two 1 values, the current matching index, the
                        ' data start row and the column count.
                        m_DataToWriteArray(0) = 1
                        m_DataToWriteArray(1) = m_MatchingIndex
                        m_DataToWriteArray(2) = 1
                        m_DataToWriteArray(3) = DataStartRow
                        m_DataToWriteArray(4) = m_NumberOfEventDrivenColumnsPerEvent
                    End If


                End If
                ' As in GetBaseDate, "Main OK" is logged only on the first success after a
                ' failure.
                If m_SystemErrorRefresh1 Then
                    m_SystemErrorRefresh1 = False
                    OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Refresh - 001", 1, "ClassDBRuntime: RefreshAllLogData: Main OK", False, False, "")
                End If
            Catch ex As Exception
                ' Steps already done before an exception are not undone. The flag makes the next
                ' successful refresh log recovery.
                OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Refresh - 001", 1, "ClassDBRuntime: RefreshAllLogData: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                m_SystemErrorRefresh1 = True
            End Try
        End If
    End Sub

End Class
