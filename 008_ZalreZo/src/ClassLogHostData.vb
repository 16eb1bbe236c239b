Imports System.Runtime.Serialization

<Serializable()>
Public Class ClassLogHostData
    Implements ISerializable


    'The header array is the same data that is in the log header table across the top of the log
    Public HeaderArray() As Object
    'The data array contains the actual log data
    Public DataArray() As Object
    ''' <summary>
    ''' One slot per log point, 0-based. It holds each point's latest value and is used to refill
    ''' rows after a rebase.
    ''' </summary>
    Private LastValuesArray() As Object
    'The logging rate is expresed in milliseconds
    Private m_LoggingRate As Double
    'The logging type
    'We are defaulting to
    '0 for snapshot
    '1 for on change
    '2 for on change with filter
    Private m_LoggingType As Integer
    'This collection is used to keep track of the tags in the spreadsheet.  It matches tag name to index value
    '<TagName, Index>
    Private colLogPoints As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    'This value keeps track of how many logs were sent
    Private m_MatchingIndex As Integer = 0
    'This value keeps track of how many rows exist before the first header information 'tag name'
    Private m_NumberOfHeaderRows As Integer
    'This variable keeps track of how many log points are defined
    Private m_NumberOfLogPoints As Integer
    'This value keeps track of how many rows exist in the log including the header rows and the data rows
    Private m_NumberOfValues As Integer = 0
    'This is the name of the group being logged in the database.  This information must match the corresponding
    'DASEngine web.config.  The group name in that file must match this name.
    Private m_OPCSystemsInstanceGUID_DBName As String
    'This is the instanceGUID
    Private m_OPCSystemsInstanceGUID As String
    'This is the human readable name of the logging group
    Private m_DBName As String
    'This is a counter that keep track of the number of values written since the last successful log
    Public NumberOfValuesSinceSuccess As Integer = 0
    'This keeps track of the last date time value
    Private m_LastDateTime As DateTime
    'This keeps track of the last date time sent
    Private m_LastDateTimeSent As DateTime
    'This queue contains log that need to be set
    Public SendQueue As New Concurrent.ConcurrentQueue(Of Object)
    'This log will keep track of the last array sent, if successful then it will be removed, otherwise it will be added
    Public LastSentArray() As Object
    'This index value is used to keep track of what the last succesful index send was, so if it fails,
    'this index value is reset back to the last successful section
    Public LastSentMatchingIndex As Integer
    Private m_DataInQueue As New Concurrent.ConcurrentQueue(Of Object)
    Private m_InProcessDataIn As Boolean = False
    ''' <summary>
    ''' Created stopped. The main constructor starts it.
    ''' </summary>
    Private ProcessValuesTimer As New System.Threading.Timer(AddressOf ProcessDataIn, Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
    Public PreviousRebuild As Boolean

    'This property provide access to the OPC Systems hash value generated from the name and GUID values
    Public ReadOnly Property GUIDName() As String
        Get
            ' The instance GUID and the group name are joined with no separator. The same string
            ' is written to slot 3 of both arrays.
            GUIDName = m_OPCSystemsInstanceGUID_DBName
        End Get
    End Property

    'This property provides access to the InstanceGUID
    Public ReadOnly Property InstanceGUID() As String
        Get
            InstanceGUID = m_OPCSystemsInstanceGUID
        End Get
    End Property

    'This property provides access to the human readable name of the logging group
    Public ReadOnly Property LoggingGroupName() As String
        Get
            LoggingGroupName = m_DBName
        End Get
    End Property

    Public Sub New(ByVal OPCSystemsInstanceGUID As String, ByVal DBName As String, ByVal localLoggingType As Integer, ByVal localLoggingRate As Double, ByVal Tags() As String)
        Try
            'The first item in the header rows is the name of the logging group
            m_NumberOfHeaderRows = 10
            m_OPCSystemsInstanceGUID = OPCSystemsInstanceGUID
            m_OPCSystemsInstanceGUID_DBName = OPCSystemsInstanceGUID + DBName
            m_DBName = DBName
            m_LoggingType = localLoggingType
            m_LoggingRate = localLoggingRate
            m_NumberOfLogPoints = Tags.GetLength(0)
            m_NumberOfValues = 0
            'The default size of the log array is one value
            ReDim DataArray(m_NumberOfHeaderRows + m_NumberOfLogPoints - 1)
            ReDim HeaderArray(m_NumberOfHeaderRows + m_NumberOfLogPoints - 1)

            'This header index array is responsible for notifying the car cloud service of data is a load or update
            'The first item is 1 for load and 2 for update
            HeaderArray(0) = 1
            'The second item is the index value
            HeaderArray(1) = m_MatchingIndex
            'The third item is the state of the data, 0 is complete, 1 is incomplete and 2 is extra
            HeaderArray(2) = 0
            'The 4th item is the name of the group
            HeaderArray(3) = OPCSystemsInstanceGUID & DBName
            'The 5th item is the number of values logged.  This number is incremented as values are logged
            HeaderArray(4) = 0
            'The sixth item is the number of log columns
            HeaderArray(5) = m_NumberOfLogPoints
            'The seventh item is the logging type
            HeaderArray(6) = m_LoggingType
            'The eighth item is the Logging Rate
            HeaderArray(7) = m_LoggingRate
            'The first header row starts at point index 0 and represents the groupname
            Dim TagName As String
            Dim localIndex As Integer = 0
            Dim x As Integer
            For x = 0 To Tags.GetLength(0) - 1
                localIndex += 1
                TagName = Tags(x)
                'if there are two signals with the same name, the log system is screwed, so don't add both
                If TagName <> "" AndAlso Not colLogPoints.ContainsKey(TagName) Then
                    colLogPoints.Add(TagName, localIndex)
                End If
                ' The header name is written even for blank or duplicate tags, so header columns
                ' stay in step with positions in Tags. Example: {"A","B","A"} maps A to 1 and B to
                ' 2, and column 3 never receives values.
                HeaderArray(m_NumberOfHeaderRows - 1 + localIndex) = TagName
            Next
            'In event driven mode there is only one value, the first value is what we are going to set it to in order to keep the synchronization happy
            'on the car cloud monitoring service.  We don't want to lie though in the engine service, so the header value gets changed back when the data
            'will send the log. 
            If m_LoggingType = ClassLogCollections.LoggingType.OnChange Or m_LoggingType = ClassLogCollections.LoggingType.OnChangeFiltered Then
                '1 is the initialization log, the first index
                m_NumberOfValues = 1
                DataArray(4) = m_NumberOfValues
            End If
            'The first item tells the ASCmd server if the array is a header array or a data array and whether or not it's a load or
            'and update operation.  1 means Load or Replace, 2 means update the records. 
            DataArray(0) = 1
            'The second item on the data array is the index value
            DataArray(1) = m_MatchingIndex
            'The third item is the state of the data, 0 is complete, 1 is incomplete and 2 is extra
            DataArray(2) = 1
            'The 4th item is the name of the group
            DataArray(3) = OPCSystemsInstanceGUID & DBName
            'The 5th item is the number of values logged.  This number is incremented as values are logged
            DataArray(4) = m_NumberOfValues
            'The sixth item is the number of log columns
            DataArray(5) = m_NumberOfLogPoints
            'The seventh item is the logging type
            DataArray(6) = m_LoggingType
            'The eighth item is the Logging Rate
            DataArray(7) = m_LoggingRate
            'This array is used to keep track of the last values that were logged so they
            'can be used to update new rows when a multiple number of rows are anticipated
            'to be added over a period of time
            ReDim LastValuesArray(m_NumberOfLogPoints - 1)
            'This code finds the most modulo number for the minutes that is less than the current time.
            'This allows us to round down to the next modulo time evenly dividisible within an hour.
            If ModuleCommon.TimeStampIsUTC Then
                ' m_LoggingRate is used as seconds: times 1000 for GetBaseDate's milliseconds, and
                ' times 10,000,000 for ticks elsewhere.
                m_LastDateTime = GetBaseDate(DateTime.UtcNow, m_LoggingRate * 1000)
            Else
                m_LastDateTime = GetBaseDate(DateTime.Now, m_LoggingRate * 1000)
            End If
            ' Draining starts one second after construction and repeats every second. If the
            ' constructor throws first, the timer is never started.
            ProcessValuesTimer.Change(1000, 1000)
        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: New: Main Exception: " & ex.Message)
        End Try
    End Sub

    Public ReadOnly Property LoggingType() As Integer
        Get
            LoggingType = m_LoggingType
        End Get
    End Property

    Public ReadOnly Property LoggingRate() As Double
        Get
            LoggingRate = m_LoggingRate
        End Get
    End Property

    Public ReadOnly Property NumberOfLogPoints() As Integer
        Get
            NumberOfLogPoints = m_NumberOfLogPoints
        End Get
    End Property

    Public ReadOnly Property NumberOfValues() As Integer
        Get
            NumberOfValues = m_NumberOfValues
        End Get
    End Property

    ''' <summary>
    ''' This waits while ProcessDataIn holds the queue lock, so producers block for the length of a
    ''' drain.
    ''' </summary>
    Friend Sub UpdateValue(LogDataSource As ClassLogDataSource)
        SyncLock (m_DataInQueue)
            m_DataInQueue.Enqueue(LogDataSource)
        End SyncLock
    End Sub

    Private Sub ProcessDataIn(ByVal state As Object)
        ' Skips a timer tick while the previous drain is still running. The flag is cleared even
        ' if the drain throws.
        If Not m_InProcessDataIn Then
            m_InProcessDataIn = True
            Try
                SyncLock (m_DataInQueue)
                    While (m_DataInQueue.Count > 0)
                        Dim ConversionException As Boolean = False
                        Dim OPCData As ClassLogDataSource
                        Try
                            Dim DataInOutput As Object = Nothing
                            m_DataInQueue.TryDequeue(DataInOutput)
                            ' An item that is not a ClassLogDataSource fails the cast and is
                            ' dropped.
                            OPCData = DataInOutput
                        Catch ex As Exception
                            ConversionException = True
                            OPCData = Nothing
                        End Try
                        If Not ConversionException Then
                            ' Readings for tags not in this group are ignored.
                            If colLogPoints.ContainsKey(OPCData.ParameterPath) Then
                                Dim PointNumber As Integer
                                PointNumber = colLogPoints.Item(OPCData.ParameterPath)
                                If PointNumber > 0 Then
                                    AddValue(PointNumber, OPCData.Value, OPCData.Quality, OPCData.TimeStamp)
                                End If
                            End If
                        End If
                    End While
                End SyncLock
            Catch ex As Exception
                If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: ProcessDataIn: Main Exception: " & ex.Message)
            End Try
            m_InProcessDataIn = False
        End If
    End Sub

    Private Sub AddEventDrivenData(PointNumber As Integer, Value As Object, Quality As Boolean, TimeStamp As DateTime)
        Try
            ' Change-based modes hold exactly one row. ReDim Preserve drops any extra rows.
            If DataArray.GetLength(0) <> m_NumberOfHeaderRows + m_NumberOfLogPoints Then
                ReDim Preserve DataArray(m_NumberOfHeaderRows + m_NumberOfLogPoints - 1)
            End If

            m_NumberOfValues = 1
            'Set the value in the DataArray associated with this OPC Comm. Service
            DataArray(4) = m_NumberOfValues
            'Set the value in the DataArray associated with this OPC Comm. Service
            If Quality Then
                ' A bad-quality reading is stored as Nothing.
                DataArray(m_NumberOfHeaderRows + PointNumber - 1) = Value
            Else
                DataArray(m_NumberOfHeaderRows + PointNumber - 1) = Nothing
            End If
        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: AddEventDrivenData: Main Exception: " & ex.Message)
        End Try
    End Sub

    Private Sub AddValue(PointNumber As Integer, Value As Object, Quality As Boolean, TimeStamp As DateTime)
        Try
            Dim Exception1 As Boolean = False
            Dim DateTimeDiff As TimeSpan
            If ModuleCommon.TimeStampIsUTC Then
                DateTimeDiff = m_LastDateTime.Subtract(DateTime.UtcNow)
            Else
                DateTimeDiff = m_LastDateTime.Subtract(DateTime.Now)
            End If
            Dim MaxMinutesFromCurrentTime As Integer
            Try
                ' The allowed drift is three logging periods in minutes, but never under 5.
                ' Example: rate 600 gives 30 minutes, rate 60 gives 3, which is raised to 5.
                MaxMinutesFromCurrentTime = m_LoggingRate * 3 / 60
                If MaxMinutesFromCurrentTime < 5 Then MaxMinutesFromCurrentTime = 5
            Catch ex As Exception
                Exception1 = True
            End Try
            'if our time stamp got way off or off, just update it
            If Not Exception1 AndAlso ((DateTimeDiff.TotalMinutes > MaxMinutesFromCurrentTime) Or (DateTimeDiff.TotalMinutes < -MaxMinutesFromCurrentTime)) Then
                ' If m_LastDateTime has drifted outside that window from the clock, the grid
                ' restarts at the sample's own timestamp, rounded down.
                m_LastDateTime = GetBaseDate(TimeStamp, (m_LoggingRate * 1000))
            End If
            Try
                ' The latest value is kept whatever its quality. Later rows that are carried up or
                ' rebased copy it.
                LastValuesArray(PointNumber - 1) = Value
            Catch ex As Exception

            End Try
            ' Change-based modes skip the time grid and only overwrite the single row.
            If m_LoggingType = ClassLogCollections.LoggingType.OnChange Or m_LoggingType = ClassLogCollections.LoggingType.OnChangeFiltered Then
                AddEventDrivenData(PointNumber, Value, Quality, TimeStamp)
                Exit Sub
            End If

            ' Rows up to the sample's time must exist before the sample is placed into them.
            CarryUpValues(TimeStamp)

            Dim DTDiff As TimeSpan = m_LastDateTime.Subtract(TimeStamp)

            ' Counts the whole periods from the sample back to m_LastDateTime, rounding a part
            ' period up. A sample later than m_LastDateTime counts as 0. Example: rate 10,
            ' m_LastDateTime 12:00:30, sample 12:00:05 gives 25 s, which is 2 periods plus a
            ' remainder, so 3.
            Dim NumberOfLogsBefore As Int64 = DTDiff.Ticks \ (m_LoggingRate * 10000000)
            If NumberOfLogsBefore < 0 Then NumberOfLogsBefore = 0
            Dim PeriodWork As Double = DTDiff.Ticks Mod (m_LoggingRate * 10000000)
            If PeriodWork > 0 Then NumberOfLogsBefore += 1
            Dim LogToLogIndex As Integer
            Dim AddedLogsIndex As Integer
            ' The sample predates every row held, so this column is overwritten in all rows.
            If NumberOfLogsBefore >= m_NumberOfValues Then
                'All of our data logs are behind us
                For AddedLogsIndex = 0 To m_NumberOfValues - 1
                    Try
                        ' Row r, point p (1-based) sits at 10 + r * points + p - 1. Example: 3
                        ' points, row 2, point 1 gives 16.
                        If Quality Then
                            DataArray(m_NumberOfHeaderRows + (AddedLogsIndex * m_NumberOfLogPoints) + PointNumber - 1) = Value
                        Else
                            DataArray(m_NumberOfHeaderRows + (AddedLogsIndex * m_NumberOfLogPoints) + PointNumber - 1) = Nothing
                        End If
                    Catch ex As Exception

                    End Try
                Next
            Else
                ' Counts back from the newest row. Example: with 5 rows and a sample 1 period
                ' back, writing starts at row 3.
                LogToLogIndex = m_NumberOfValues - 1 - NumberOfLogsBefore
                If LogToLogIndex >= 0 Then
                    Dim NumberOfValuesLastindex As Integer
                    NumberOfValuesLastindex = m_NumberOfValues - 1
                    Do While True
                        Try
                            If Quality Then
                                DataArray(m_NumberOfHeaderRows + (LogToLogIndex * m_NumberOfLogPoints) + PointNumber - 1) = Value
                            Else
                                DataArray(m_NumberOfHeaderRows + (LogToLogIndex * m_NumberOfLogPoints) + PointNumber - 1) = Nothing
                            End If
                            LogToLogIndex += 1
                            If LogToLogIndex > NumberOfValuesLastindex Then Exit Do
                        Catch ex As Exception
                            Exit Do
                        End Try
                    Loop
                End If
            End If
        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: AddValue: Main Exception: " & ex.Message)
        End Try
    End Sub

    Friend Sub PreProcessBeforePost()
        If ModuleCommon.TimeStampIsUTC Then
            ' Rows are carried up to two seconds before now, so a period that ended within the
            ' last two seconds is not appended yet.
            CarryUpValues(DateTime.UtcNow.AddSeconds(-2))
        Else
            CarryUpValues(DateTime.Now.AddSeconds(-2))
        End If
    End Sub

    'At predefined time periods, each log will be recorded, if we are doing event logging the post will record the data
    'we have the last values array.
    Friend Sub CarryUpValues(TimeStamp As DateTime)
        Try
            If m_LoggingType = ClassLogCollections.LoggingType.OnChange Or m_LoggingType = ClassLogCollections.LoggingType.OnChangeFiltered Then
                Exit Sub
            End If
            Dim Exception1 As Boolean = False
            Dim Exception2 As Boolean = False
            Dim MaxMinutesFromCurrentTime As Integer
            Try
                MaxMinutesFromCurrentTime = m_LoggingRate * 3 / 60
                If MaxMinutesFromCurrentTime < 5 Then MaxMinutesFromCurrentTime = 5
            Catch ex As Exception
                If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: CarryUpValues: The minutes being set for the watchdog has failed: " & ex.Message)
                Exception2 = True
            End Try
            Dim DateTimeDiff As TimeSpan
            Try
                If ModuleCommon.TimeStampIsUTC Then
                    DateTimeDiff = m_LastDateTime.Subtract(DateTime.UtcNow)
                Else
                    DateTimeDiff = m_LastDateTime.Subtract(DateTime.Now)
                End If
            Catch ex As Exception
                If (OASLogs.m_LogErrors) Then
                    OASLogs.LogError("ClassLogHostData: CarryUpValues: m_LastDateTime is way off of now: " & ex.Message)
                    OASLogs.LogError("ClassLogHostData: CarryUpValues: m_LastDateTime : " & m_LastDateTime.ToString())
                    If ModuleCommon.TimeStampIsUTC Then
                        OASLogs.LogError("ClassLogHostData: CarryUpValues: m_LastDateTime : " & System.DateTime.UtcNow.ToString())
                    Else
                        OASLogs.LogError("ClassLogHostData: CarryUpValues: m_LastDateTime : " & System.DateTime.Now.ToString())
                    End If
                End If
                Exception1 = True
            End Try

            'if our time stamp got way off or off, just update it
            If Not Exception2 AndAlso ((DateTimeDiff.TotalMinutes > MaxMinutesFromCurrentTime) Or (DateTimeDiff.TotalMinutes < -MaxMinutesFromCurrentTime) Or Exception1) Then
                If Not Exception1 Then
                    Try
                        DateTimeDiff = m_LastDateTime.Subtract(TimeStamp)
                    Catch ex As Exception
                        'If there is an exception, then timestamp is way off of m_LastDateTime, so just set timestamp to server time for now
                        If (OASLogs.m_LogErrors) Then
                            OASLogs.LogError("ClassLogHostData: CarryUpValues: TimeStamp from the OPC Server is way off of m_LastDateTime: " & ex.Message)
                            OASLogs.LogError("ClassLogHostData: CarryUpValues: TimeStamp : " & TimeStamp.ToString())
                            OASLogs.LogError("ClassLogHostData: CarryUpValues: m_LastDateTime : " & m_LastDateTime.ToString())
                        End If
                        If ModuleCommon.TimeStampIsUTC Then
                            TimeStamp = DateTime.UtcNow
                        Else
                            TimeStamp = DateTime.Now
                        End If
                        Exception1 = True 'this value will see if we hit the second catch in a few lines
                    End Try
                End If
                ' This second test uses the gap to the sample, not to now. If the sample lies
                ' within the window of m_LastDateTime, no rebase happens even though
                ' m_LastDateTime drifted from the clock.
                If (DateTimeDiff.TotalMinutes > MaxMinutesFromCurrentTime) Or (DateTimeDiff.TotalMinutes < -MaxMinutesFromCurrentTime) Or Exception1 Then
                    Try
                        If Exception1 Then
                            'if exception 1, then timestamp is way different than m_LastDateTime, so you have to assume the current time is which ever one is closest to now...
                            m_LastDateTime = GetBaseDate(TimeStamp, (m_LoggingRate * 1000))
                        ElseIf (DateTimeDiff.TotalMinutes > MaxMinutesFromCurrentTime) Then
                            'if timestamp is greater than m_LastDateTime, the system is either behind in setting values or first time starting up.  So, in either case, we should set values
                            'using TimeStamp from the logged Tag value
                            m_LastDateTime = GetBaseDate(TimeStamp, (m_LoggingRate * 1000))
                        Else
                            'Otherwise, if m_LastDateTime is greater than the TimeStamp, the TimeStamp is bad and way in the future and the current time is not correct
                            If ModuleCommon.TimeStampIsUTC Then
                                ' Reached when the sample is more than the window past
                                ' m_LastDateTime. The grid restarts from the current clock rather
                                ' than from the sample.
                                m_LastDateTime = GetBaseDate(DateTime.UtcNow, (m_LoggingRate * 1000))
                            Else
                                m_LastDateTime = GetBaseDate(DateTime.Now, (m_LoggingRate * 1000))
                            End If
                        End If
                        ' A rebase collapses the log to one row holding the last known values. An
                        ' empty log stays empty.
                        If m_NumberOfValues > 0 Then
                            ReDim Preserve DataArray(m_NumberOfHeaderRows + m_NumberOfLogPoints - 1)
                            Dim LogPointIndex As Integer
                            Try
                                For LogPointIndex = 0 To m_NumberOfLogPoints - 1
                                    DataArray(m_NumberOfHeaderRows + LogPointIndex) = LastValuesArray(LogPointIndex)
                                Next
                            Catch ex As Exception
                            End Try
                            m_NumberOfValues = 1
                            DataArray(4) = m_NumberOfValues
                        End If

                    Catch ex As Exception
                        If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: CarryUpValues: Exception 1: " & ex.Message)
                        If ModuleCommon.TimeStampIsUTC Then
                            m_LastDateTime = DateTime.UtcNow
                        Else
                            m_LastDateTime = DateTime.Now
                        End If
                    End Try
                End If
            End If
            Dim nextLogDateTime As DateTime
            Dim UpdateDateTimeDiff As DateTime
            Try
                ' The next slot is one period after the newest row.
                nextLogDateTime = m_LastDateTime.AddTicks(m_LoggingRate * 10000000)
                UpdateDateTimeDiff = TimeStamp
            Catch ex As Exception
                If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: CarryUpValues: Exception 2: " & ex.Message)
                Exit Sub
            End Try

            ' Nothing is appended until the timestamp reaches that slot.
            If TimeStamp >= nextLogDateTime Then
                'If we are here, then the next log occurs before now, so we need to add records to the log by filling the last
                'values so that all time periods are evenly populated
                If m_NumberOfValues < 1 Then
                    'If there are no values, set values to last values array
                    Try
                        ' Seeds row 0 from LastValuesArray but leaves the count at 0. The loop
                        ' below then counts that row in without copying over it, because its
                        ' source row would be -1.
                        ReDim Preserve DataArray(m_NumberOfHeaderRows + m_NumberOfLogPoints - 1)
                        Dim LogPointIndex As Integer

                        For LogPointIndex = 0 To m_NumberOfLogPoints - 1
                            DataArray(m_NumberOfHeaderRows + LogPointIndex) = LastValuesArray(LogPointIndex)
                        Next
                        m_NumberOfValues = 0
                        DataArray(4) = m_NumberOfValues
                    Catch ex As Exception
                        If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: CarryUpValues: Exception 3: " & ex.Message)
                    End Try
                End If
                Dim initialTimeStamp As DateTime = m_LastDateTime
                Dim numberOfLogPeriodsWorthOfData As Integer
                'The total amount of time that exists from the time the record was logged to the current time is divided by the Logging Rate, the result is the difference in the number of log periods
                Dim UpdateTimeSpan As TimeSpan
                Try
                    UpdateTimeSpan = UpdateDateTimeDiff.Subtract(m_LastDateTime)
                    ' Counts whole periods from m_LastDateTime to the sample. Example: rate 10,
                    ' m_LastDateTime 12:00:00, sample 12:00:35 gives 3, so three rows are appended
                    ' and m_LastDateTime becomes 12:00:30.
                    numberOfLogPeriodsWorthOfData = (UpdateTimeSpan.Ticks \ (m_LoggingRate * 10000000))
                Catch ex As Exception
                    If (OASLogs.m_LogErrors) Then
                        OASLogs.LogError("ClassLogHostData: CarryUpValues: Exception 4: " & ex.Message)
                        OASLogs.LogError("ClassLogHostData: CarryUpValues: finalTimeStamp: " & UpdateDateTimeDiff.ToString())
                        OASLogs.LogError("ClassLogHostData: CarryUpValues: m_LastDateTime: " & m_LastDateTime.ToString())
                        OASLogs.LogError("ClassLogHostData: CarryUpValues: m_LoggingRate: " & m_LoggingRate.ToString())
                    End If
                    Try
                        ' Fallback: with m_LastDateTime set to the sample the span is zero, so no
                        ' rows are appended on this pass.
                        m_LastDateTime = UpdateDateTimeDiff
                        UpdateTimeSpan = UpdateDateTimeDiff.Subtract(m_LastDateTime)
                        numberOfLogPeriodsWorthOfData = (UpdateTimeSpan.Ticks \ (m_LoggingRate * 10000000))
                    Catch ex1 As Exception
                        Exit Sub
                    End Try
                End Try

                If numberOfLogPeriodsWorthOfData > 0 Then
                    Dim LogNumber As Integer
                    Dim LogPointIndex As Integer
                    Dim SourceLogPointNumber As Integer
                    Dim TargetLogPointNumber As Integer
                    Try
                        initialTimeStamp = initialTimeStamp.AddTicks(m_LoggingRate * 10000000 * numberOfLogPeriodsWorthOfData)
                        ' The array only grows here, never shrinks. Example: 3 points, 2 rows held
                        ' and 3 new periods need 10 + (3 + 2) * 3 = 25 elements.
                        If DataArray.GetLength(0) < (m_NumberOfHeaderRows + ((numberOfLogPeriodsWorthOfData + m_NumberOfValues) * m_NumberOfLogPoints)) Then
                            ReDim Preserve DataArray(m_NumberOfHeaderRows + ((numberOfLogPeriodsWorthOfData + m_NumberOfValues) * m_NumberOfLogPoints) - 1)
                        End If
                        For LogNumber = 0 To numberOfLogPeriodsWorthOfData - 1
                            SourceLogPointNumber = m_NumberOfValues - 1
                            TargetLogPointNumber = SourceLogPointNumber + 1
                            If m_NumberOfValues > 0 Then
                                For LogPointIndex = 0 To m_NumberOfLogPoints - 1
                                    Try
                                        ' Each appended row is a copy of the row before it, not of
                                        ' LastValuesArray, so every column keeps its last filed
                                        ' value. The first appended row after an empty log is the
                                        ' one seeded from LastValuesArray above.
                                        DataArray(m_NumberOfHeaderRows + (TargetLogPointNumber * m_NumberOfLogPoints) + LogPointIndex) = DataArray(m_NumberOfHeaderRows + (SourceLogPointNumber * m_NumberOfLogPoints) + LogPointIndex)
                                    Catch ex As Exception
                                    End Try
                                Next
                            End If
                            m_NumberOfValues += 1
                        Next
                    Catch ex As Exception
                        OASLogs.LogError("ClassLogHostData: CarryUpValues: Exception 5: " & ex.Message)
                    End Try
                    DataArray(4) = m_NumberOfValues
                    m_LastDateTime = initialTimeStamp
                    ' Header slot 9 holds the time of the newest row. It is written only when rows
                    ' are appended.
                    DataArray(9) = m_LastDateTime
                End If
            End If
        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: CarryUpValues: Main Exception: " & ex.Message)
        End Try
    End Sub

    Private Function GetBaseDate(ByVal TimeStamp As DateTime, ByVal UpdateRate As Double) As DateTime
        Dim ReturnTimeStamp As DateTime
        'Function to take a datetime and round down to the nearest UpdateRate based time
        Try
            'UpdateRate is in milliseconds
            Dim SecondsInUpdateRate As Integer = CInt(UpdateRate / 1000)
            Dim MinutesInUpdateRate As Integer = CInt(UpdateRate / 60000)
            Dim HoursInUpdateRate As Integer = CInt(UpdateRate / 3600000.0)
            Dim roundedTimeSpan As TimeSpan
            ' The branch limits keep each divisor at least 1. A rate of 1000 ms or less only drops
            ' the part second.
            If UpdateRate <= 1000 Then
                'we want to trim of the milliseconds
                roundedTimeSpan = System.TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod 10000000))
                ReturnTimeStamp = TimeStamp.Subtract(roundedTimeSpan)
                Return ReturnTimeStamp
            End If
            If UpdateRate <= 60000 Then
                'Here we are going to seconds mod
                ReturnTimeStamp = TimeStamp
                'First, roll the milliseconds mod of the seconds
                roundedTimeSpan = System.TimeSpan.FromSeconds(TimeStamp.Second Mod SecondsInUpdateRate)
                ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
                'Now remove the ticks
                roundedTimeSpan = System.TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod 10000000))
                ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
                Return ReturnTimeStamp
            End If
            If UpdateRate <= 3600000 Then
                'Here we are going to minutes mod
                ReturnTimeStamp = TimeStamp
                'First, roll the milliseconds mod of the minutes
                roundedTimeSpan = System.TimeSpan.FromMinutes(TimeStamp.Minute Mod MinutesInUpdateRate)
                ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
                'Now remove the secs
                roundedTimeSpan = System.TimeSpan.FromSeconds(TimeStamp.Second)
                ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
                'Then remove the ticks
                roundedTimeSpan = System.TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod 10000000))
                ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
                Return ReturnTimeStamp
            End If
            ReturnTimeStamp = TimeStamp
            'First, roll the milliseconds mod of the hours
            roundedTimeSpan = System.TimeSpan.FromHours(TimeStamp.Hour Mod HoursInUpdateRate)
            ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
            'Now remove the minutes
            roundedTimeSpan = System.TimeSpan.FromMinutes(TimeStamp.Minute)
            ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
            'Now remove the secs
            roundedTimeSpan = System.TimeSpan.FromSeconds(TimeStamp.Second)
            ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
            'Then remove the ticks
            roundedTimeSpan = System.TimeSpan.FromTicks(CInt(TimeStamp.Ticks Mod 10000000))
            ReturnTimeStamp = ReturnTimeStamp.Subtract(roundedTimeSpan)
        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: GetBaseDate: Main Exception: " & ex.Message)
            ' On failure the timestamp is returned unrounded.
            Return TimeStamp
        End Try
        Return ReturnTimeStamp
    End Function

    'When changes to the log occur, only the changes are downloaded
    Friend Sub RefreshLog(ByVal localLoggingType As Integer, ByVal localLoggingRate As Double, ByVal Tags() As String)
        Try
            ' A zero index makes the next PrepareSendData call send only the listening notice,
            ' unless a rebuild has already run.
            m_MatchingIndex = 0
            m_LoggingType = localLoggingType
            m_LoggingRate = localLoggingRate
            m_NumberOfLogPoints = Tags.GetLength(0)
            Dim TagName As String
            Dim TagIndex As Integer
            Dim HeadersNeedToChange As Boolean = False
            Dim logpoint As KeyValuePair(Of String, Object)

            'First, check to make sure the tags haven't changed, first we will check to see if the counts are the same
            Try
                ' colLogPoints skips blank and duplicate tags, so a list containing them always
                ' counts as changed. Each kept tag must also sit at its same 1-based position. An
                ' index outside Tags counts as changed.
                If Tags.GetLength(0) = colLogPoints.Count Then
                    For Each logpoint In colLogPoints
                        TagName = logpoint.Key
                        TagIndex = logpoint.Value
                        If TagName <> Tags(TagIndex - 1) Then
                            HeadersNeedToChange = True
                            Exit For
                        End If
                    Next
                Else
                    HeadersNeedToChange = True
                End If
            Catch ex As Exception
                HeadersNeedToChange = True
            End Try
            ' When the tags are unchanged, Preserve keeps the old tag names past slot 9.
            ReDim Preserve HeaderArray(m_NumberOfHeaderRows + m_NumberOfLogPoints - 1)

            'This header index array is responsible for notifying the car cloud service of data is a load or update
            'The first item is 1 for load and 2 for update
            HeaderArray(0) = 1
            'The second item is the index value
            HeaderArray(1) = m_MatchingIndex
            'The third item is the state of the data, 0 is complete, 1 is incomplete and 2 is extra
            HeaderArray(2) = 0
            'The 4th item is the name of the group
            HeaderArray(3) = m_OPCSystemsInstanceGUID_DBName
            'The 5th item is the number of values logged.  This number is incremented as values are logged
            HeaderArray(4) = 0
            'The sixth item is the number of log columns
            HeaderArray(5) = m_NumberOfLogPoints
            'The seventh item is the logging type
            HeaderArray(6) = m_LoggingType
            'The eighth item is the Logging Rate
            HeaderArray(7) = m_LoggingRate
            'The first header row starts at point index 0 and represents the groupname
            If HeadersNeedToChange Then
                'Clear the collection object of the old tags
                colLogPoints.Clear()
                TagIndex = 0
                For Each TagName In Tags
                    TagIndex += 1
                    If TagName <> "" AndAlso Not colLogPoints.ContainsKey(TagName) Then
                        colLogPoints.Add(TagName, TagIndex)
                    End If
                    HeaderArray(m_NumberOfHeaderRows - 1 + TagIndex) = TagName
                Next
                ' Changed tags discard all rows. Unchanged tags keep the rows and m_LastDateTime.
                m_NumberOfValues = 0
                ReDim DataArray(m_NumberOfHeaderRows + m_NumberOfLogPoints - 1)
            End If
            'In event driven mode there is only one value, the first value is what we are going to set it to in order to keep the synchronization happy
            'on the car cloud monitoring service.  We don't want to lie though in the engine service, so the header value gets changed back when the data
            'will send the log. 
            If m_LoggingType = ClassLogCollections.LoggingType.OnChange Or m_LoggingType = ClassLogCollections.LoggingType.OnChangeFiltered Then
                ReDim Preserve DataArray(m_NumberOfHeaderRows + m_NumberOfLogPoints - 1)
                m_NumberOfValues = 1
                DataArray(4) = m_NumberOfValues
            End If
            'The first item tells the ASCmd server if the array is a header array or a data array and whether or not it's a load or
            'and update operation.  1 means Load or Replace, 2 means update the records. 
            DataArray(0) = 1
            'The second item on the data array is the index value
            DataArray(1) = 1
            'The third item is the state of the data, 0 is complete, 1 is incomplete and 2 is extra
            DataArray(2) = 1
            'The 4th item is the name of the group
            DataArray(3) = m_OPCSystemsInstanceGUID_DBName
            'The 5th item is the number of values logged.  This number is incremented as values are logged
            DataArray(4) = m_NumberOfValues
            'The sixth item is the number of log columns
            DataArray(5) = m_NumberOfLogPoints
            'The seventh item is the logging type
            DataArray(6) = m_LoggingType
            'The eighth item is the Logging Rate
            DataArray(7) = m_LoggingRate
            'This array is used to keep track of the last values that were logged so they
            'can be used to update new rows when a multiple number of rows are anticipated
            'to be added over a period of time
            If HeadersNeedToChange Then
                ReDim LastValuesArray(m_NumberOfLogPoints - 1)
                'This code finds the most modulo number for the minutes that is less than the current time.
                'This allows us to round down to the next modulo time evenly dividisible within an hour.
                If ModuleCommon.TimeStampIsUTC Then
                    m_LastDateTime = GetBaseDate(DateTime.UtcNow, m_LoggingRate * 1000)
                Else
                    m_LastDateTime = GetBaseDate(DateTime.Now, m_LoggingRate * 1000)
                End If
            End If
        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: RefreshLog: Main Exception: " & ex.Message)
        End Try
    End Sub

    'This sub iterates through the queue and preps the arrays to be sent
    Friend Function PrepareSendData() As Boolean
        Try
            ' This is the first call after a reset, with no rebuild pending. It only raises the
            ' index to 1 and returns True, and nothing is queued on this call.
            If Not PreviousRebuild AndAlso m_MatchingIndex = 0 Then
                'Now we know, the matching index was reset, so we need to send out an update saying this system is listening
                m_MatchingIndex = 1
                HeaderArray(1) = m_MatchingIndex
                DataArray(1) = m_MatchingIndex
                m_LastDateTimeSent = m_LastDateTime
                Return True
            End If
            Try
                'This makes a copy of the data to send to the device
                Dim LocalArray() As Object
                If m_NumberOfValues = 0 Then
                    'If the log did not record any values, then just send an array consisting of the header info
                    ReDim LocalArray(m_NumberOfHeaderRows - 1)
                    Dim index As Integer
                    For index = 0 To m_NumberOfHeaderRows - 1
                        LocalArray(index) = DataArray(index)
                    Next
                Else
                    'If values were recorded, then create a array object consisting of all of the data logged
                    ReDim LocalArray(DataArray.GetLength(0) - 1)
                    ' This counter grows with every queued log. This class never lowers it.
                    NumberOfValuesSinceSuccess += m_NumberOfValues
                    DataArray.CopyTo(LocalArray, 0)
                End If
                ' The lock also covers RebuildSendQueue's whole drain and refill, so an enqueue
                ' here waits for it.
                SyncLock (SendQueue)
                    SendQueue.Enqueue(LocalArray)
                End SyncLock
            Catch ex As Exception

            End Try
            'This code block creates a new Logging Group Header based on what currently exists
            If LoggingType = ClassLogCollections.LoggingType.SnapShot Then
                ' Only snapshot logs start over after each send. Change-based logs keep their
                ' single row. The old rows stay in the array but are no longer counted.
                m_NumberOfValues = 0
                DataArray(4) = m_NumberOfValues
            End If
            Return False
        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: PrepareSendData: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function

    Friend Sub RebuildSendQueue(ByVal IncludeLastSentArray As Boolean)
        Try
            ' This stops PrepareSendData from sending another listening notice.
            PreviousRebuild = True
            Dim tmpQueue As New Concurrent.ConcurrentQueue(Of Object)
            If IncludeLastSentArray Then
                If LastSentArray IsNot Nothing Then
                    ' The last sent array goes to the front, ahead of everything already queued,
                    ' so the oldest data is retried first.
                    If LastSentArray.GetLength(0) > 4 AndAlso (CDbl(CStr(LastSentArray(2))) = ClassLogCollections.DataState.Complete Or CDbl(LastSentArray(4)) > 0) Then
                        tmpQueue.Enqueue(LastSentArray)
                    End If
                    LastSentArray = Nothing
                End If
            End If
            Dim tempResults() As Object
            SyncLock (SendQueue)
                Do While SendQueue.Count > 0
                    SendQueue.TryDequeue(tempResults)
                    ' A batch is kept only if it has more than 4 elements and its state slot is
                    ' Complete or its value count is above 0. Everything else is dropped for good.
                    If tempResults IsNot Nothing AndAlso tempResults.GetLength(0) > 4 AndAlso (CDbl(CStr(tempResults(2))) = ClassLogCollections.DataState.Complete Or CDbl(tempResults(4)) > 0) Then
                        tmpQueue.Enqueue(tempResults)
                    End If
                Loop
                Do While tmpQueue.Count > 0
                    If tmpQueue.TryDequeue(tempResults) Then SendQueue.Enqueue(tempResults)
                Loop
            End SyncLock
        Catch ex As Exception
            If (OASLogs.m_LogErrors) Then OASLogs.LogError("ClassLogHostData: RebuildSendQueue: Main Exception: " & ex.Message)
        End Try
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim enumerator As SerializationInfoEnumerator = info.GetEnumerator
        Dim t As System.Type = Me.GetType
        While enumerator.MoveNext
            Try
                ' Fields are matched by name, and that includes private ones. A saved name with no
                ' matching field is skipped, and a value that fails to set leaves the field's
                ' initializer value in place.
                Dim f As System.Reflection.FieldInfo = t.GetField(enumerator.Name, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
                If f IsNot Nothing Then
                    Dim v As Object = enumerator.Value
                    Dim ft As System.Type = f.FieldType
                    If ft Is GetType(List(Of Object)) Then
                        ' Older streams may hold ArrayList or Hashtable. These are converted to
                        ' the field types, with keys turned into strings.
                        If TypeOf v Is ArrayList Then
                            Dim li As ArrayList = CType(v, ArrayList)
                            Dim nl As New List(Of Object)(li.Count)
                            For Each item As Object In li
                                nl.Add(item)
                            Next
                            f.SetValue(Me, nl)
                        ElseIf TypeOf v Is List(Of Object) Then
                            f.SetValue(Me, v)
                        End If
                    ElseIf ft Is GetType(Dictionary(Of String, Object)) Then
                        If TypeOf v Is Hashtable Then
                            Dim ht As Hashtable = CType(v, Hashtable)
                            Dim nd As New Dictionary(Of String, Object)(ht.Count)
                            For Each k As Object In ht.Keys
                                nd(k.ToString) = ht(k)
                            Next
                            f.SetValue(Me, nd)
                        ElseIf TypeOf v Is Dictionary(Of String, Object) Then
                            f.SetValue(Me, v)
                        End If
                    Else
                        Try
                            f.SetValue(Me, v)
                        Catch
                        End Try
                    End If
                End If
            Catch
            End Try
        End While
    End Sub

    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim fields As System.Reflection.FieldInfo() = Me.GetType.GetFields(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic)
        For Each f As System.Reflection.FieldInfo In fields
            Try
                ' Every instance field except the timer is saved under its own name. Renaming a
                ' field means its saved value is no longer restored.
                If f.FieldType IsNot GetType(System.Threading.Timer) Then
                    info.AddValue(f.Name, f.GetValue(Me))
                End If
            Catch
            End Try
        Next
    End Sub

End Class
