''' <summary>
''' Tracks one on/off signal. All times are kept in minutes and converted only when they are
''' published. Counts are never converted. Cycle math runs on UTC, while the published tag
''' timestamps follow TimeStampIsUTC. Each Set_* helper stores a value, stamps it and pushes it to
''' trends, data logs and subscribed clients in one step, so every change fans out to all three.
''' </summary>
Friend Class ClassTimeOnAndCountParameter

#Region "Declarations"
    ' Represents the base full tag path for this module
    Private m_FullTagPath As String
    ' The parameter type needs to be a character value to reserve an opening
    '  private module variable to reference using an enum.
    Friend m_ParameterType As String
    ' Represents the time of day to reset the current day values to 0.
    Private m_DayResetHour As Integer

    Private m_DayResetMinute As Integer

    ' The number of minutes that represents Period 1
    Private m_Period1Minutes As Double

    ' The number of minutes that represents Period 2
    Private m_Period2Minutes As Double

    Private m_IsTrendPoint As Boolean

    ' Holds the time units that are derived from the main plugin file -> 0 = hours default; 1 = minutes; 2 = seconds
    Private m_TimeOnUnits As TimeOnTypes

    ' Check the time on units only if it is hours or seconds
    Private m_CheckTimeOnUnits As Boolean = False

    ' Holds the actual runtime TimeOn value
    Private m_TimeOn As Double = 0
    ''' <summary>
    ''' The *_TimeStampSet flags start False even though the constructor seeds the timestamps. The
    ''' first publish through a refresh path therefore replaces the seeded time with the time of
    ''' that publish. After a Set_* helper has run, refresh paths reuse the stored time.
    ''' </summary>
    Private m_Last_TimeOn_TimeStampSet As Boolean = False
    Private m_Last_TimeOn_TimeStamp As DateTime
    ' Holds the current day TimeOn value
    Private m_TimeOnCurrentDay As Double = 0
    Private m_Last_TimeOnCurrentDay_TimeStampSet As Boolean = False
    Private m_Last_TimeOnCurrentDay_TimeStamp As DateTime
    ' Holds the period 1 TimeOn value
    Private m_TimeOnPeriod1 As Double = 0
    Private m_Last_TimeOnPeriod1_TimeStampSet As Boolean = False
    Private m_Last_TimeOnPeriod1_TimeStamp As DateTime
    ' Holds the period 2 TimeOn value
    Private m_TimeOnPeriod2 As Double = 0
    Private m_Last_TimeOnPeriod2_TimeStampSet As Boolean = False
    Private m_Last_TimeOnPeriod2_TimeStamp As DateTime
    ' Holds the runtime TimeOn value
    Private m_TimeOnTotal As Double = 0
    Private m_Last_TimeOnTotal_TimeStampSet As Boolean = False
    Private m_Last_TimeOnTotal_TimeStamp As DateTime
    ' Holds the current day count
    Friend m_CountCurrentDay As Integer = 0
    Private m_Last_CountCurrentDay_TimeStampSet As Boolean = False
    Private m_Last_CountCurrentDay_TimeStamp As DateTime
    ' Holds the period 1 count
    Friend m_CountPeriod1 As Integer = 0
    Private m_Last_CountPeriod1_TimeStampSet As Boolean = False
    Private m_Last_CountPeriod1_TimeStamp As DateTime
    ' Holds the period 2 count
    Friend m_CountPeriod2 As Integer = 0
    Private m_Last_CountPeriod2_TimeStampSet As Boolean = False
    Private m_Last_CountPeriod2_TimeStamp As DateTime
    ' Holds the runtime count
    Friend m_CountTotal As Integer = 0
    Private m_Last_CountTotal_TimeStampSet As Boolean = False
    Private m_Last_CountTotal_TimeStamp As DateTime
    ' Holds the previous value
    Friend m_PreviousValue As Boolean = False

    'Holds when the cycle was first started
    Friend m_TimeStarted As DateTime

    'Holds when the current day cycle was first started
    Friend m_CurrentDayTimeStarted As DateTime
    ' Holds when the current day timer was last reset
    '  (e.g. What day of the week did the reset take place)
    Friend m_LastCurrentDayResetDay As Integer = 0

    'Holds the array of cycle times
    Friend m_CurrentDayTimeOnArray As New List(Of Object)
    'Holds the total of all the cycle times
    Friend m_CurrentDayTimeOnTotal As Double = 0

    'Holds the array of cycle times
    Friend m_Period1TimeOnArray As New List(Of Object)

    'Holds the total of all the cycle times
    Friend m_Period1TimeOnTotal As Double = 0
    ''' <summary>
    ''' Cached start and end of element 0 of m_Period1TimeOnArray. They are written when the first
    ''' segment enters an empty queue and rewritten after the head is removed, so they mirror the
    ''' head while the queue holds items. They are read only while the queue is not empty.
    ''' </summary>
    Friend m_Period1TimeOnFirstStartTimeInQueue As DateTime
    Friend m_Period1TimeOnFirstEndTimeInQueue As DateTime
    'Holds the array of cycle times
    Friend m_Period2TimeOnArray As New List(Of Object)

    'Holds the total of all the cycle times
    Friend m_Period2TimeOnTotal As Double = 0
    ''' <summary>
    ''' Cached start and end of element 0 of m_Period2TimeOnArray, under the same rules as the
    ''' Period 1 pair.
    ''' </summary>
    Friend m_Period2TimeOnFirstStartTimeInQueue As DateTime
    Friend m_Period2TimeOnFirstEndTimeInQueue As DateTime

    'Holds the total of all the cycle times
    Friend m_TotalTimeOnTotal As Double = 0

    'Holds if the disable time on and count is enabled or not
    Private m_DisableTimeOnAndCount As Boolean
    ''' <summary>
    ''' The latest raw input, recorded even while counting is disabled.
    ''' </summary>
    Private m_PreviousValueForDisable As Boolean

    ' Holds the maintained list of parameters to refresh for the clients
    Private m_ClientItemsHashSet As HashSet(Of String)

#End Region

#Region "Read Parameters"
    ReadOnly Property TimeOn() As Double
        Get
            Return m_TimeOn
        End Get
    End Property

    ReadOnly Property TimeOnCurrentDay() As Double
        Get
            Return m_TimeOnCurrentDay
        End Get
    End Property

    ReadOnly Property TimeOnPeriod1() As Double
        Get
            Return m_TimeOnPeriod1
        End Get
    End Property

    ReadOnly Property TimeOnPeriod2() As Double
        Get
            Return m_TimeOnPeriod2
        End Get
    End Property

    ReadOnly Property TimeOnTotal() As Double
        Get
            Return m_TimeOnTotal
        End Get
    End Property

    ReadOnly Property CountCurrentDay() As Integer
        Get
            Return m_CountCurrentDay
        End Get
    End Property

    ReadOnly Property CountPeriod1() As Integer
        Get
            Return m_CountPeriod1
        End Get
    End Property

    ReadOnly Property CountPeriod2() As Integer
        Get
            Return m_CountPeriod2
        End Get
    End Property

    ReadOnly Property CountTotal() As Integer
        Get
            Return m_CountTotal
        End Get
    End Property
#End Region

#Region "New"
    ''' <summary>
    ''' Builds the tracker with every timestamp seeded to now on the configured clock. A refresh
    ''' that runs before any value change then still has a timestamp to publish. Counters, totals
    ''' and queues start at zero and empty.
    ''' </summary>
    Sub New(FullTagPath As String, ParameterType As String, ResetHour As Integer, ResetMinute As Integer, Period1Minutes As Double, Period2Minutes As Double, IsTrendPoint As Boolean, TimeOnUnits As TimeOnTypes)

        Try


            'Set the first class start values to make sure that the time stamp values are set.
            'Backdate the start times to account for no trigger updates.
            If TimeStampIsUTC = True Then
                ' One instant is copied into all nine stamps, so they agree at start-up.
                Dim localTime As DateTime = DateTime.UtcNow
                m_Last_TimeOn_TimeStamp = localTime
                m_Last_TimeOnCurrentDay_TimeStamp = localTime
                m_Last_TimeOnPeriod1_TimeStamp = localTime
                m_Last_TimeOnPeriod2_TimeStamp = localTime
                m_Last_TimeOnTotal_TimeStamp = localTime
                m_Last_CountCurrentDay_TimeStamp = localTime
                m_Last_CountPeriod1_TimeStamp = localTime
                m_Last_CountPeriod2_TimeStamp = localTime
                m_Last_CountTotal_TimeStamp = localTime
            Else
                Dim localTime As DateTime = DateTime.Now()
                m_Last_TimeOn_TimeStamp = localTime
                m_Last_TimeOnCurrentDay_TimeStamp = localTime
                m_Last_TimeOnPeriod1_TimeStamp = localTime
                m_Last_TimeOnPeriod2_TimeStamp = localTime
                m_Last_TimeOnTotal_TimeStamp = localTime
                m_Last_CountCurrentDay_TimeStamp = localTime
                m_Last_CountPeriod1_TimeStamp = localTime
                m_Last_CountPeriod2_TimeStamp = localTime
                m_Last_CountTotal_TimeStamp = localTime
            End If

            m_FullTagPath = FullTagPath
            ' Tag names are built as path & "." & name, so a leading dot would make every
            ' published tag name start with a dot. Only one leading dot is stripped: ".Pump1"
            ' becomes "Pump1".
            If m_FullTagPath.StartsWith(".") = True Then m_FullTagPath = m_FullTagPath.Remove(0, 1)

            m_ParameterType = ParameterType

            m_DayResetHour = ResetHour
            m_DayResetMinute = ResetMinute

            m_Period1Minutes = Period1Minutes
            m_Period2Minutes = Period2Minutes

            m_IsTrendPoint = IsTrendPoint

            m_TimeOnUnits = TimeOnUnits
            ' Minutes is the stored unit, so only Hours and Seconds need conversion. This flag
            ' lets ReturnUnitsValue return early for Minutes.
            If m_TimeOnUnits = TimeOnTypes.Minutes Then
                m_CheckTimeOnUnits = False
            Else
                m_CheckTimeOnUnits = True

            End If


        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: New: Main Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#Region "First Load"
    ' If the first load of the drivers detects a current day timer setting, read the settings from the database and run this method to set the starting value.
    '  A normal start the datadase value is a 0.
    Friend Sub FirstLoad()

        ' Publishes the totals that callers have loaded into the Friend fields before this call.
        ' Only the four time values are published here. m_TimeOn and the counts are not.
        Set_TimeOnCurrentDay_Value(m_CurrentDayTimeOnTotal)
        Set_TimeOnPeriod1_Value(m_Period1TimeOnTotal)
        Set_TimeOnPeriod2_Value(m_Period2TimeOnTotal)
        Set_TimeOnTotal_Value(m_TotalTimeOnTotal)

    End Sub
#End Region

#Region "Set Value"
    ' This method is run when a update is made to a parameter.
    ' This routine performs the actual run time and refreshes the accumulated values.
    Friend Sub SetValue(ValueToUpdate As Boolean)

        Try
            ' Recorded before the disable check, so ResetTimeOnAndCount can replay the latest
            ' input when counting is enabled again.
            m_PreviousValueForDisable = ValueToUpdate

            ' While disabled, m_PreviousValue stays False from ResetValues, so edges seen during
            ' the disable are not counted or timed.
            If m_DisableTimeOnAndCount = True Then Exit Sub


            'The setvalue method is run to start and stop the time on and count
            'The value has changed so check for actually running

            Try
                ' Only edges act. A repeated True or a repeated False leaves counts and queues
                ' untouched. The running times of an active cycle are advanced by UpdateUTCTime,
                ' not here.
                If m_PreviousValue <> ValueToUpdate Then
                    If ValueToUpdate = True Then
                        'Value has changed to true
                        'Start the cycle
                        Dim startTime = DateTime.UtcNow

                        ' Cycle starts are always UTC, whatever TimeStampIsUTC says. UpdateUTCTime
                        ' subtracts a UTC time from them, so both must stay on the same clock.
                        m_TimeStarted = startTime
                        ' A separate start for the current-day share. The day reset moves this one
                        ' to the reset moment, while m_TimeStarted keeps the true start for the
                        ' periods and the total.
                        m_CurrentDayTimeStarted = startTime

                        'Increment all the period counts
                        'Current Day
                        Set_CountCurrentDay_Value(m_CountCurrentDay + 1)

                        'Period 1
                        SyncLock m_Period1TimeOnArray
                            ' On a rising edge, the period count is the completed segments still
                            ' queued plus the cycle just started; two queued segments give 3.
                            ' Set_CountPeriod1_Value forces 0 when Period 1 is disabled.
                            Set_CountPeriod1_Value(m_Period1TimeOnArray.Count + 1)
                        End SyncLock

                        'Period 2
                        SyncLock m_Period2TimeOnArray
                            Set_CountPeriod2_Value(m_Period2TimeOnArray.Count + 1)
                        End SyncLock

                        'Total
                        Set_CountTotal_Value(m_CountTotal + 1)

                    Else
                        'Value has changed to false  and completes the cycle
                        If m_CountTotal > 0 Then

                            'Check time on all the time periods
                            'Check and increment the on time counters
                            Dim endTime As DateTime = DateTime.UtcNow

                            'Check and increment the on time counters
                            'Get the time on cycle time in minutes
                            Dim span As TimeSpan = endTime.Subtract(m_CurrentDayTimeStarted)
                            ' The falling edge is processed only if a start has been counted since
                            ' the last reset. With m_CountTotal at 0 there is no start time for
                            ' this cycle. The current-day share runs from m_CurrentDayTimeStarted.
                            ' So a cycle on at 23:50, with a reset at 00:00 and off at 00:10, adds
                            ' 10 minutes to the current day but 20 minutes to the periods and the
                            ' total.
                            Dim timeOnCycleTime As Double = span.TotalMinutes

                            ' A zero-length cycle, with start and end in the same clock tick, is
                            ' counted but adds no queued segment and no time.
                            If timeOnCycleTime > 0 Then
                                'Increment the time total
                                m_CurrentDayTimeOnTotal += timeOnCycleTime
                                'Add the new time segment to the queue
                                SyncLock m_CurrentDayTimeOnArray
                                    ' ClassTimeOnTimes instances are the only items added to these
                                    ' Object lists. The readers in UpdateUTCTime convert element 0
                                    ' back to ClassTimeOnTimes.
                                    m_CurrentDayTimeOnArray.Add(New ClassTimeOnTimes(m_CurrentDayTimeStarted, endTime, timeOnCycleTime))
                                End SyncLock
                                'Update the time on current day property
                                Set_TimeOnCurrentDay_Value(m_CurrentDayTimeOnTotal)
                            End If

                            'Clear the cycle time on
                            Set_TimeOn_Value(0)

                            'Get the time on cycle time in minutes
                            span = endTime.Subtract(m_TimeStarted)
                            ' The full cycle length from the true start, used for both periods and
                            ' the running total.
                            timeOnCycleTime = span.TotalMinutes

                            If timeOnCycleTime > 0 Then


                                'Process the period 1 time
                                If m_Period1Minutes > 0 Then
                                    ' Locks the list instance itself, the same object
                                    ' UpdateUTCTime locks. The queue add and the head cache update
                                    ' therefore do not interleave with a window check.
                                    SyncLock m_Period1TimeOnArray
                                        ' If the queue was empty, the new segment becomes the
                                        ' head, so the cached head times are taken from it.
                                        ' Otherwise the existing head stays cached.
                                        If m_Period1TimeOnArray.Count < 1 Then
                                            'It is the first item entering the queue.
                                            'Update the first time in the queue property.
                                            m_Period1TimeOnFirstStartTimeInQueue = m_TimeStarted
                                            m_Period1TimeOnFirstEndTimeInQueue = endTime
                                        End If
                                        'Add the new time segment to the queue
                                        m_Period1TimeOnArray.Add(New ClassTimeOnTimes(m_TimeStarted, endTime, timeOnCycleTime))
                                    End SyncLock

                                    'Increment the time total
                                    m_Period1TimeOnTotal += timeOnCycleTime

                                    'Update the time on period 1 property
                                    Dim AdjustedTime = endTime.AddMinutes(-m_Period1Minutes)
                                    ' Trims the part of the head segment that lies before the
                                    ' window start. Example: Period 60, head 10:00 to 10:30, cycle
                                    ' ends 11:20, window start 10:20, so 20 minutes are taken off
                                    ' the total. Only the head is trimmed. Older segments are left
                                    ' to UpdateUTCTime, which removes at most one per call.
                                    If m_Period1TimeOnFirstStartTimeInQueue < AdjustedTime Then
                                        Dim newSpan = AdjustedTime.Subtract(m_Period1TimeOnFirstStartTimeInQueue)
                                        Set_TimeOnPeriod1_Value(m_Period1TimeOnTotal - newSpan.TotalMinutes)
                                    Else
                                        Set_TimeOnPeriod1_Value(m_Period1TimeOnTotal)
                                    End If

                                End If


                                'Process the period 2 time
                                If m_Period2Minutes <> 0 Then
                                    SyncLock m_Period2TimeOnArray
                                        If m_Period2TimeOnArray.Count < 1 Then
                                            'It is the first item entering the queue.
                                            'Update the first time in the queue property.
                                            m_Period2TimeOnFirstStartTimeInQueue = m_TimeStarted
                                            m_Period2TimeOnFirstEndTimeInQueue = endTime
                                        End If
                                        'Add the new time segment to the queue
                                        m_Period2TimeOnArray.Add(New ClassTimeOnTimes(m_TimeStarted, endTime, timeOnCycleTime))
                                    End SyncLock

                                    'Increment the time total
                                    m_Period2TimeOnTotal += timeOnCycleTime

                                    'Update the time on period 2 property
                                    Dim AdjustedTime = endTime.AddMinutes(-m_Period2Minutes)
                                    If m_Period2TimeOnFirstStartTimeInQueue < AdjustedTime Then
                                        Dim newSpan = AdjustedTime.Subtract(m_Period2TimeOnFirstStartTimeInQueue)
                                        Set_TimeOnPeriod2_Value(m_Period2TimeOnTotal - newSpan.TotalMinutes)
                                    Else
                                        Set_TimeOnPeriod2_Value(m_Period2TimeOnTotal)
                                    End If

                                End If


                                'Increment the time total
                                m_TotalTimeOnTotal += timeOnCycleTime

                            End If

                            'Clear the cycle times on
                            'Not going to update the time on total since the time just got completed.
                            Set_TimeOn_Value(0)

                        End If
                    End If
                End If
                ' Set only after the edge handling above finishes. If an exception is thrown
                ' there, the previous state is kept and the next call sees the same edge again.
                m_PreviousValue = ValueToUpdate
            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: SetValue: Exception: " & ex.Message)

            End Try

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: SetValue: Main Exception: " & ex.Message)

        End Try

    End Sub
#End Region


#Region "Update UTC Time"
    ' This method is run by the plugins module on various schedules.
    ' This routine performs the actual run time and refreshes the accumulated values.
    Friend Sub UpdateUTCTime(localUTCTime As DateTime)

        'Check the time on and count disable value
        If m_DisableTimeOnAndCount = True Then Exit Sub

        ' The argument must be UTC. It is subtracted from the UTC cycle starts and turned to local
        ' time for the day reset. Period values, counts and the day reset move only as often as
        ' the caller runs this.
        Try

            Dim span As TimeSpan
            'Update the on time values.
            'Current on cycle time.
            If m_PreviousValue = True Then
                ' While on, the active cycle length is recomputed from the true start. While off,
                ' m_TimeOn stays 0 from the falling edge, so the "+ m_TimeOn" terms below add
                ' nothing.
                span = localUTCTime.Subtract(m_TimeStarted)
                Set_TimeOn_Value(span.TotalMinutes)

                'Current day on cycle time.
                SyncLock m_CurrentDayTimeOnArray
                    ' If segments completed since the last day reset, the active cycle started
                    ' after them and so after the reset. Its whole m_TimeOn then belongs to the
                    ' current day. With no completed segment, the active cycle may span the reset,
                    ' so only the part since m_CurrentDayTimeStarted is counted.
                    If m_CurrentDayTimeOnArray.Count > 0 Then
                        'There are finished time segments in the queue
                        Set_TimeOnCurrentDay_Value(m_CurrentDayTimeOnTotal + m_TimeOn)
                    Else
                        'There are no time finished time segments in the queue
                        span = localUTCTime.Subtract(m_CurrentDayTimeStarted)
                        ' No completed segment today, so the current-day value is the active cycle
                        ' measured from m_CurrentDayTimeStarted. That start is the reset moment if
                        ' the cycle spans the reset.
                        Set_TimeOnCurrentDay_Value(span.TotalMinutes)
                    End If
                End SyncLock

            End If

            'Check for a current day reset
            Dim localDateTime As DateTime = localUTCTime.ToLocalTime()

            'Check for the reset time
            ' If the reset minute is different from the last procees reset, reset the current day values to 0.
            If (localDateTime.Hour = m_DayResetHour) AndAlso (localDateTime.Minute = m_DayResetMinute) AndAlso (m_LastCurrentDayResetDay <> localDateTime.Day) Then
                'Yes, the reset time has been crossed.
                'Update the current day on time queue
                SyncLock m_CurrentDayTimeOnArray
                    ' The reset test above needs the exact local hour and minute, so a call must
                    ' land inside that minute for the reset to happen that day.
                    ' m_LastCurrentDayResetDay holds the day of the month of the last reset, so
                    ' later calls in the same minute do not reset again. Example: reset at 06:00,
                    ' last reset on the 5th; the calls at 06:00 on the 6th reset once and store 6.
                    m_CurrentDayTimeOnArray.Clear()
                End SyncLock
                'Update the current day on time running total
                m_CurrentDayTimeOnTotal = 0
                'Update the current day on time property
                Set_TimeOnCurrentDay_Value(m_CurrentDayTimeOnTotal)

                'Update the current state cycle information and the current day count
                If m_PreviousValue = True Then
                    'The current state is on
                    m_CurrentDayTimeStarted = localUTCTime

                    ' The active cycle counts toward the new day only if it started within the
                    ' last 24 hours. Example: a cycle on for 22 hours at the reset gives 1; one on
                    ' for 30 hours gives 0. Either way, its current-day time restarts from the
                    ' reset moment set just above.
                    If m_TimeStarted > localUTCTime.AddDays(-1) Then
                        'The current on cycle run is within the last 24 hours
                        Set_CountCurrentDay_Value(1)
                    Else
                        'The current on cycle is greater than 24 hours. Assumed it already took place yesterday.
                        Set_CountCurrentDay_Value(0)
                    End If
                Else
                    'The current state is off.  No current day cycle to adjust
                    Set_CountCurrentDay_Value(0)
                End If
                'Update the current day reset so it will not run again until the next day.
                m_LastCurrentDayResetDay = localDateTime.Day
            End If


            'Process the period 1 time
            If m_Period1Minutes > 0 Then
                'Get the thread lock to prevent update more than once at a single time
                SyncLock m_Period1TimeOnArray
                    'Are there any time cycles in the queue waiting for processing?
                    If m_Period1TimeOnArray.Count > 0 Then
                        'Yes, add the adjust the time.
                        'Update the time on period 1 property
                        Dim AdjustedStartTime = localUTCTime.AddMinutes(-m_Period1Minutes)
                        ' AdjustedStartTime is the start of the sliding window: now minus
                        ' Period1Minutes. There are three cases. A head segment that ends before
                        ' the window is dropped. A head that straddles the window start is
                        ' trimmed. A head that starts inside the window counts whole. The period
                        ' value is the queued minutes inside the window plus the active cycle.
                        If m_Period1TimeOnFirstStartTimeInQueue < AdjustedStartTime Then
                            'The first start time is older than one period on the clock

                            'Is the end time within the past one period on the clock
                            If m_Period1TimeOnFirstEndTimeInQueue < AdjustedStartTime Then
                                'The next end time is before the first start time in the queue is older than one period on the clock
                                'Remove the corresponding time from the queue stacks
                                Dim queue As ClassTimeOnTimes = m_Period1TimeOnArray(0)
                                ' Only one expired segment is dropped per call. With several
                                ' expired segments, the value catches up over that many calls. The
                                ' running total and the queue must change together, or the period
                                ' value drifts from the segments actually held.
                                m_Period1TimeOnTotal -= queue.TimeOn
                                m_Period1TimeOnArray.RemoveAt(0)

                                'Update count -- but only if there are more than 0 items in the queue
                                '  Only one cycle will roll off per clock tick
                                '  (Keeps the count in the dump truck cycle vibration problem)
                                If m_PreviousValue = True Then
                                    ' After the drop, the active cycle adds one to the count only
                                    ' if it began inside the window.
                                    If m_TimeStarted > AdjustedStartTime Then
                                        'The start time of the active cycle is greater than the points start date which is the first cycle to the queue.
                                        Set_CountPeriod1_Value(m_Period1TimeOnArray.Count + 1)
                                    Else
                                        'The start time of the active cycle is less than the points start date which is the first cycle to the queue.
                                        Set_CountPeriod1_Value(m_Period1TimeOnArray.Count)
                                    End If
                                Else
                                    ' While off, only the completed segments still queued are
                                    ' counted.
                                    Set_CountPeriod1_Value(m_Period1TimeOnArray.Count)
                                End If

                                ' If the queue is now empty, the value below is the active cycle
                                ' alone, capped at the window length.
                                If m_Period1TimeOnArray.Count > 0 Then
                                    ' The cached head is refreshed from the new element 0, so the
                                    ' next call compares against the segment now at the front.
                                    queue = m_Period1TimeOnArray(0)
                                    m_Period1TimeOnFirstStartTimeInQueue = queue.StartTime
                                    m_Period1TimeOnFirstEndTimeInQueue = queue.EndTime

                                    'There are more items in the queue
                                    Set_TimeOnPeriod1_Value(m_Period1TimeOnTotal + m_TimeOn)

                                Else
                                    'There are no items left in the queue
                                    'The only time value is the current time on

                                    'Check the current state of the point
                                    If m_TimeOn > m_Period1Minutes Then
                                        'Check if the current state is on
                                        Set_TimeOnPeriod1_Value(m_Period1Minutes)
                                    ElseIf m_PreviousValue = True Then
                                        'The current state is on
                                        'Check that the valuse is only equal to the time on value and not the total and time on value
                                        Set_TimeOnPeriod1_Value(m_TimeOn)
                                    Else
                                        'The current state is off
                                        Set_TimeOnPeriod1_Value(m_TimeOn)
                                    End If

                                End If

                            Else
                                'The next end time is within the adjusted time.
                                '  The first start time may be older than the adjusted time but is not removed until the end time falls within the period.

                                'If active cycle then try to add it to the count function, but only increment as high as the current queue total plus 1.
                                If m_PreviousValue = True Then
                                    'This is the current state of the point is on, excpet when the start time of the active cycle falls within the period.
                                    If m_CountPeriod1 <> m_Period1TimeOnArray.Count Then Set_CountPeriod1_Value(m_Period1TimeOnArray.Count)
                                Else
                                    'This is the current state of the point is off, increment to only hte current total.
                                    If m_CountPeriod1 <> m_Period1TimeOnArray.Count - 1 Then Set_CountPeriod1_Value(m_Period1TimeOnArray.Count - 1)
                                End If

                                ' The straddling head adds only its in-window part. Example:
                                ' Period 60, now 11:00, window start 10:00, head 09:40 to 10:15,
                                ' queue total 50, active 5, gives 50 - 20 + 5 = 35. The count
                                ' above leaves the straddling head out: the queue count while on
                                ' (head out, active cycle in), one less while off. Its in-window
                                ' minutes are still kept in the time.
                                Dim newSpan = AdjustedStartTime.Subtract(m_Period1TimeOnFirstStartTimeInQueue)
                                Set_TimeOnPeriod1_Value(m_Period1TimeOnTotal - newSpan.TotalMinutes + m_TimeOn)

                            End If

                        Else
                            'The first start time is newer than one period window
                            'Update the time on period 1 value
                            If m_TimeOnPeriod1 <> m_Period1TimeOnTotal + m_TimeOn Then Set_TimeOnPeriod1_Value(m_Period1TimeOnTotal + m_TimeOn)

                        End If

                    Else
                        'There are no items in the queue
                        'Just set the on time value

                        'Check the current state of the point
                        If m_TimeOn > m_Period1Minutes Then
                            'Check if the current state is on
                            If m_TimeOnPeriod1 <> m_Period1Minutes Then Set_TimeOnPeriod1_Value(m_Period1Minutes)
                            ' Queue empty and the active cycle longer than the window: the value
                            ' is capped at the window length, and the count is 0 because the cycle
                            ' began before the window. Example: on for 75 minutes with Period 60
                            ' gives 60. The <> guards skip republishing unchanged values, since
                            ' every Set_* call pushes to trends, logs and clients.
                            If m_CountPeriod1 <> 0 Then Set_CountPeriod1_Value(0)
                        Else
                            'The vlaue changed to a value less than the total period value
                            If m_TimeOnPeriod1 <> m_TimeOn Then Set_TimeOnPeriod1_Value(m_TimeOn)

                        End If

                    End If
                End SyncLock
            End If


            'Process the period 2 time
            If m_Period2Minutes > 0 Then
                'Get the thread lock to prevent update more than once at a single time
                SyncLock m_Period2TimeOnArray
                    'Are there any time cycles in the queue waiting for processing?
                    If m_Period2TimeOnArray.Count > 0 Then
                        'Yes, add the adjust the time.
                        'Update the time on period 2 property
                        Dim AdjustedStartTime = localUTCTime.AddMinutes(-m_Period2Minutes)
                        ' Same sliding-window rules as Period 1, using Period2Minutes for the
                        ' window length.
                        If m_Period2TimeOnFirstStartTimeInQueue < AdjustedStartTime Then
                            'The first start time is older than one period on the clock

                            'Is the end time within the past one period on the clock
                            If m_Period2TimeOnFirstEndTimeInQueue < AdjustedStartTime Then
                                'The next end time is before the first start time in the queue is older than one period on the clock
                                'Remove the corresponding time from the queue stacks
                                Dim queue As ClassTimeOnTimes = m_Period2TimeOnArray(0)
                                ' As for Period 1, one expired segment at most is dropped per
                                ' call. The total and the queue change together.
                                m_Period2TimeOnTotal -= queue.TimeOn
                                m_Period2TimeOnArray.RemoveAt(0)

                                'Update count
                                If m_PreviousValue = True Then
                                    ' The active cycle adds one to the count only if it began
                                    ' inside the window.
                                    If m_TimeStarted > AdjustedStartTime Then
                                        'The start time of the active cycle is greater than the points start date which is the first cycle to the queue.
                                        Set_CountPeriod2_Value(m_Period2TimeOnArray.Count + 1)
                                    Else
                                        'The start time of the active cycle is less than the points start date which is the first cycle to the queue.
                                        Set_CountPeriod2_Value(m_Period2TimeOnArray.Count)
                                    End If
                                Else
                                    Set_CountPeriod2_Value(m_Period2TimeOnArray.Count)
                                End If

                                ' If segments remain, refresh the cached head from the new element
                                ' 0. If not, the value is the active cycle alone, capped at the
                                ' window length.
                                If m_Period2TimeOnArray.Count > 0 Then
                                    queue = m_Period2TimeOnArray(0)
                                    m_Period2TimeOnFirstStartTimeInQueue = queue.StartTime
                                    m_Period2TimeOnFirstEndTimeInQueue = queue.EndTime

                                    'There are more items in the queue
                                    Set_TimeOnPeriod2_Value(m_Period2TimeOnTotal + m_TimeOn)

                                Else
                                    'There are no items left in the queue
                                    'The only time value is the current time on

                                    'Check the current state of the point
                                    If m_TimeOn > m_Period2Minutes Then
                                        'Check if the current state is on
                                        Set_TimeOnPeriod2_Value(m_Period2Minutes)
                                    ElseIf m_PreviousValue = True Then
                                        'The current state is on
                                        'Check that the valuse is only equal to the time on value and not the total and time on value
                                        Set_TimeOnPeriod2_Value(m_TimeOn)
                                    Else
                                        'The current state is off
                                        Set_TimeOnPeriod2_Value(m_TimeOn)
                                    End If

                                End If

                            Else
                                'The next end time is within the adjusted time.
                                '  The first start time may be older than the adjusted time but is not removed until the end time falls within the period.

                                'If active cycle then try to add it to the count function, but only increment as high as the current queue total plus 1.
                                If m_PreviousValue = True Then
                                    'This is the current state of the point is on, excpet when the start time of the active cycle falls within the period.
                                    If m_CountPeriod2 <> m_Period2TimeOnArray.Count Then Set_CountPeriod2_Value(m_Period2TimeOnArray.Count)
                                Else
                                    'This is the current state of the point is off, increment to only hte current total.
                                    If m_CountPeriod2 <> m_Period2TimeOnArray.Count - 1 Then Set_CountPeriod2_Value(m_Period2TimeOnArray.Count - 1)
                                End If

                                ' The straddling head adds only its in-window minutes and is left
                                ' out of the count, as for Period 1.
                                Dim newSpan = AdjustedStartTime.Subtract(m_Period2TimeOnFirstStartTimeInQueue)
                                Set_TimeOnPeriod2_Value(m_Period2TimeOnTotal - newSpan.TotalMinutes + m_TimeOn)

                            End If

                        Else
                            'The first start time is newer than one period window
                            'Update the time on period 2 value
                            If m_TimeOnPeriod2 <> m_Period2TimeOnTotal + m_TimeOn Then Set_TimeOnPeriod2_Value(m_Period2TimeOnTotal + m_TimeOn)

                        End If

                    Else
                        'There are no items in the queue
                        'Just set the on time value

                        'Check the current state of the point
                        If m_TimeOn > m_Period2Minutes Then
                            'Check if the current state is on
                            If m_TimeOnPeriod2 <> m_Period2Minutes Then Set_TimeOnPeriod2_Value(m_Period2Minutes)
                            ' The active cycle is longer than the window with nothing queued, so
                            ' the value is the window length and the count is 0.
                            If m_CountPeriod2 <> 0 Then Set_CountPeriod2_Value(0)
                        Else
                            'The vlaue changed to a value less than the total period value
                            If m_TimeOnPeriod2 <> m_TimeOn Then Set_TimeOnPeriod2_Value(m_TimeOn)
                        End If

                    End If
                End SyncLock
            End If

            'Set the new time on total
            If m_PreviousValue = True Then
                ' The completed running total plus the active cycle while on. While off, it is
                ' republished only when it differs from the completed total.
                Set_TimeOnTotal_Value(m_TotalTimeOnTotal + m_TimeOn)
            Else
                If m_TimeOnTotal <> m_TotalTimeOnTotal Then Set_TimeOnTotal_Value(m_TotalTimeOnTotal)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: UpdateUTCTime: Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#Region "Update Client Item"
    ''' <summary>
    ''' Registers a client parameter name, such as m_ParameterType &amp; "TimeOn", and pushes its
    ''' current value at once. Each name is stored once. Later Set_* calls push only the names in
    ''' this set.
    ''' </summary>
    Friend Sub AddClientItems(localParameterToAdd As String)
        'Check if there are any items currently in the maintained list
        If m_ClientItemsHashSet Is Nothing Then m_ClientItemsHashSet = New HashSet(Of String)
        If m_ClientItemsHashSet.Contains(localParameterToAdd) = False Then m_ClientItemsHashSet.Add(localParameterToAdd)

        'Update the client tag
        localUpdateClientTagData(localParameterToAdd)
    End Sub

    ''' <summary>
    ''' Pushes one value to clients from cache. A name that matches none of the eight built names
    ''' does nothing. Times are converted by ReturnUnitsValue; counts are sent as integers.
    ''' </summary>
    Private Sub localUpdateClientTagData(localParameterNameToRefresh As String)
        ' Check if the parameter name on time
        If localParameterNameToRefresh = m_ParameterType & "TimeOn" Then
            Dim tagTimeStamp As DateTime
            ' The first publish stamps now and marks the stamp as set. Later pushes reuse the time
            ' of the last value change.
            If m_Last_TimeOn_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOn_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOn_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOn_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_TimeOn_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "TimeOn", ReturnUnitsValue(m_TimeOn), tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If

        ' Check if the parameter name is on time current day
        If localParameterNameToRefresh = m_ParameterType & "TimeOnCurrentDay" Then
            Dim tagTimeStamp As DateTime
            If m_Last_TimeOnCurrentDay_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnCurrentDay_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnCurrentDay_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnCurrentDay_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_TimeOnCurrentDay_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "TimeOnCurrentDay", ReturnUnitsValue(m_TimeOnCurrentDay), tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If


        ' Check if the parameter name is on time period 1
        If localParameterNameToRefresh = m_ParameterType & "TimeOnPeriod1" Then
            Dim tagTimeStamp As DateTime
            If m_Last_TimeOnPeriod1_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnPeriod1_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnPeriod1_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnPeriod1_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_TimeOnPeriod1_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod1", ReturnUnitsValue(m_TimeOnPeriod1), tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If


        ' Check if the parameter name is on time period 2
        If localParameterNameToRefresh = m_ParameterType & "TimeOnPeriod2" Then
            Dim tagTimeStamp As DateTime
            If m_Last_TimeOnPeriod2_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnPeriod2_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnPeriod2_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnPeriod2_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_TimeOnPeriod2_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod2", ReturnUnitsValue(m_TimeOnPeriod2), tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If


        ' Check if the parameter name is on time total
        If localParameterNameToRefresh = m_ParameterType & "TimeOnTotal" Then
            Dim tagTimeStamp As DateTime
            If m_Last_TimeOnTotal_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnTotal_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnTotal_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnTotal_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_TimeOnTotal_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "TimeOnTotal", ReturnUnitsValue(m_TimeOnTotal), tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If

        ' Check if the parameter name is count current day
        If localParameterNameToRefresh = m_ParameterType & "CountCurrentDay" Then
            Dim tagTimeStamp As DateTime
            If m_Last_CountCurrentDay_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountCurrentDay_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountCurrentDay_TimeStamp = DateTime.Now()
                End If
                m_Last_CountCurrentDay_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_CountCurrentDay_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "CountCurrentDay", m_CountCurrentDay, tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If


        ' Check if the parameter name is count period 1
        If localParameterNameToRefresh = m_ParameterType & "CountPeriod1" Then
            Dim tagTimeStamp As DateTime
            If m_Last_CountPeriod1_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountPeriod1_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountPeriod1_TimeStamp = DateTime.Now()
                End If
                m_Last_CountPeriod1_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_CountPeriod1_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "CountPeriod1", m_CountPeriod1, tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If

        ' Check if the parameter name is count period 2
        If localParameterNameToRefresh = m_ParameterType & "CountPeriod2" Then
            Dim tagTimeStamp As DateTime
            If m_Last_CountPeriod2_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountPeriod2_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountPeriod2_TimeStamp = DateTime.Now()
                End If
                m_Last_CountPeriod2_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_CountPeriod2_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "CountPeriod2", m_CountPeriod2, tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If

        ' Check if the parameter name is count total
        If localParameterNameToRefresh = m_ParameterType & "CountTotal" Then
            Dim tagTimeStamp As DateTime
            If m_Last_CountTotal_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountTotal_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountTotal_TimeStamp = DateTime.Now()
                End If
                m_Last_CountTotal_TimeStampSet = True
            End If

            tagTimeStamp = m_Last_CountTotal_TimeStamp

            OASClientTags.UpdateClientTagData(m_FullTagPath & "." & m_ParameterType & "CountTotal", m_CountTotal, tagTimeStamp, True, UpdateSourceTypes.Cache)

        End If

    End Sub

    ''' <summary>
    ''' Re-sends every registered name, each with its stored timestamp.
    ''' </summary>
    Friend Sub RefreshAllClientItems()
        If m_ClientItemsHashSet Is Nothing = False Then
            For Each hashItem As String In m_ClientItemsHashSet
                localUpdateClientTagData(hashItem)
            Next
        End If
    End Sub
#End Region

#Region "Refresh Values"
    ''' <summary>
    ''' Republishes all eight values. Trends are written only when TrendRefreshOnly is True; data
    ''' logs and subscribed clients are written on every call. With AddForClients the name is
    ''' registered first, so it is pushed in this same call.
    ''' </summary>
    Friend Sub RefreshValues(AddForClients As Boolean, ClientRefreshOnly As Boolean, TrendRefreshOnly As Boolean, localParameterNameToRefresh As String)

        ' First check if this is the add for refresh client items
        If AddForClients = True Then
            'Check if there are any items currently in the maintained list
            If m_ClientItemsHashSet Is Nothing Then m_ClientItemsHashSet = New HashSet(Of String)
            If m_ClientItemsHashSet.Contains(localParameterNameToRefresh) = False Then m_ClientItemsHashSet.Add(localParameterNameToRefresh)
        End If

        Try

            Dim TagPath As String
            Dim objectToPass As Object
            Dim doubleToPass As Double

            ' Check if the parameter name on time
            If m_Last_TimeOn_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOn_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOn_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOn_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOn"
            doubleToPass = ReturnUnitsValue(m_TimeOn)
            'Refresh Trends
            If TrendRefreshOnly = True Then
                ' Trend values are unit-converted doubles. Counts further down go to trends as
                ' Double.
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOn_TimeStamp, True)
            End If

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOn_TimeStamp, True)

            ' Clients receive only the names they registered.
            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOn") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOn_TimeStamp, True, UpdateSourceTypes.Cache)

            ' Check if the parameter name is on time current day
            If m_Last_TimeOnCurrentDay_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnCurrentDay_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnCurrentDay_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnCurrentDay_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnCurrentDay"
            doubleToPass = ReturnUnitsValue(m_TimeOnCurrentDay)
            'Refresh Trends
            If TrendRefreshOnly = True Then
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnCurrentDay_TimeStamp, True)
            End If

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnCurrentDay_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnCurrentDay") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnCurrentDay_TimeStamp, True, UpdateSourceTypes.Cache)


            ' Check if the parameter name is on time period 1
            If m_Last_TimeOnPeriod1_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnPeriod1_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnPeriod1_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnPeriod1_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod1"
            doubleToPass = ReturnUnitsValue(m_TimeOnPeriod1)
            'Refresh Trends
            If TrendRefreshOnly = True Then
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnPeriod1_TimeStamp, True)
            End If

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnPeriod1_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnPeriod1") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnPeriod1_TimeStamp, True, UpdateSourceTypes.Cache)


            ' Check if the parameter name is on time period 2
            If m_Last_TimeOnPeriod2_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnPeriod2_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnPeriod2_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnPeriod2_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod2"
            doubleToPass = ReturnUnitsValue(m_TimeOnPeriod2)
            'Refresh Trends
            If TrendRefreshOnly = True Then
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnPeriod2_TimeStamp, True)
            End If

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnPeriod2_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnPeriod2") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnPeriod2_TimeStamp, True, UpdateSourceTypes.Cache)


            ' Check if the parameter name is on time total
            If m_Last_TimeOnTotal_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnTotal_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnTotal_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnTotal_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnTotal"
            doubleToPass = ReturnUnitsValue(m_TimeOnTotal)
            'Refresh Trends
            If TrendRefreshOnly = True Then
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnTotal_TimeStamp, True)
            End If

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnTotal_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnTotal") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnTotal_TimeStamp, True, UpdateSourceTypes.Cache)


            ' Check if the parameter name is count current day
            If m_Last_CountCurrentDay_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountCurrentDay_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountCurrentDay_TimeStamp = DateTime.Now()
                End If
                m_Last_CountCurrentDay_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountCurrentDay"
            'Refresh Trends
            If TrendRefreshOnly = True Then
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountCurrentDay), m_Last_CountCurrentDay_TimeStamp, True)
            End If

            objectToPass = m_CountCurrentDay
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountCurrentDay_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountCurrentDay") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountCurrentDay_TimeStamp, True, UpdateSourceTypes.Cache)

            ' Check if the parameter name is count period 1
            If m_Last_CountPeriod1_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountPeriod1_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountPeriod1_TimeStamp = DateTime.Now()
                End If
                m_Last_CountPeriod1_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountPeriod1"
            'Refresh Trends
            If TrendRefreshOnly = True Then
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountPeriod1), m_Last_CountPeriod1_TimeStamp, True)
            End If

            objectToPass = m_CountPeriod1
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountPeriod1_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountPeriod1") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountPeriod1_TimeStamp, True, UpdateSourceTypes.Cache)

            ' Check if the parameter name is count period 2
            If m_Last_CountPeriod2_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountPeriod2_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountPeriod2_TimeStamp = DateTime.Now()
                End If
                m_Last_CountPeriod2_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountPeriod2"
            'Refresh Trends
            If TrendRefreshOnly = True Then
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountPeriod2), m_Last_CountPeriod2_TimeStamp, True)
            End If

            objectToPass = m_CountPeriod2
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountPeriod2_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountPeriod2") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountPeriod2_TimeStamp, True, UpdateSourceTypes.Cache)

            ' Check if the parameter name is count total
            If m_Last_CountTotal_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountTotal_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountTotal_TimeStamp = DateTime.Now()
                End If
                m_Last_CountTotal_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountTotal"
            'Refresh Trends
            If TrendRefreshOnly = True Then
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountTotal), m_Last_CountTotal_TimeStamp, True)
            End If

            objectToPass = m_CountTotal
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountTotal_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountTotal") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountTotal_TimeStamp, True, UpdateSourceTypes.Cache)

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: RefreshValues: Exception: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Set As Bad Value"
    ' This method is run by the plugins module to update values with the update quality set to bad.
    'This routine refreshes the parameter values with a bad update quality
    Friend Sub SetAsBadValue()

        ' Publishes the current values with quality False and the System source. Trends are
        ' written whenever this is a trend point, with no TrendRefreshOnly gate.
        Try

            Dim TagPath As String
            Dim objectToPass As Object
            Dim doubleToPass As Double

            ' Check if the parameter name on time
            If m_Last_TimeOn_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOn_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOn_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOn_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOn"
            doubleToPass = ReturnUnitsValue(m_TimeOn)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOn_TimeStamp, False)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOn_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOn") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOn_TimeStamp, False, UpdateSourceTypes.System)

            ' Check if the parameter name is on time current day
            If m_Last_TimeOnCurrentDay_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnCurrentDay_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnCurrentDay_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnCurrentDay_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnCurrentDay"
            doubleToPass = ReturnUnitsValue(m_TimeOnCurrentDay)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnCurrentDay_TimeStamp, False)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnCurrentDay_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnCurrentDay") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnCurrentDay_TimeStamp, False, UpdateSourceTypes.System)


            ' Check if the parameter name is on time period 1
            If m_Last_TimeOnPeriod1_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnPeriod1_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnPeriod1_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnPeriod1_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod1"
            doubleToPass = ReturnUnitsValue(m_TimeOnPeriod1)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnPeriod1_TimeStamp, False)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnPeriod1_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnPeriod1") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnPeriod1_TimeStamp, False, UpdateSourceTypes.System)


            ' Check if the parameter name is on time period 2
            If m_Last_TimeOnPeriod2_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnPeriod2_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnPeriod2_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnPeriod2_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod2"
            doubleToPass = ReturnUnitsValue(m_TimeOnPeriod2)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnPeriod2_TimeStamp, False)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnPeriod2_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnPeriod2") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnPeriod2_TimeStamp, False, UpdateSourceTypes.System)


            ' Check if the parameter name is on time total
            If m_Last_TimeOnTotal_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_TimeOnTotal_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_TimeOnTotal_TimeStamp = DateTime.Now()
                End If
                m_Last_TimeOnTotal_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnTotal"
            doubleToPass = ReturnUnitsValue(m_TimeOnTotal)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnTotal_TimeStamp, False)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnTotal_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnTotal") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnTotal_TimeStamp, False, UpdateSourceTypes.System)


            ' Check if the parameter name is count current day
            If m_Last_CountCurrentDay_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountCurrentDay_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountCurrentDay_TimeStamp = DateTime.Now()
                End If
                m_Last_CountCurrentDay_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountCurrentDay"
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountCurrentDay), m_Last_CountCurrentDay_TimeStamp, False)

            objectToPass = m_CountCurrentDay
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountCurrentDay_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountCurrentDay") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountCurrentDay_TimeStamp, False, UpdateSourceTypes.System)

            ' Check if the parameter name is count period 1
            If m_Last_CountPeriod1_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountPeriod1_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountPeriod1_TimeStamp = DateTime.Now()
                End If
                m_Last_CountPeriod1_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountPeriod1"
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountPeriod1), m_Last_CountPeriod1_TimeStamp, False)

            objectToPass = m_CountPeriod1
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountPeriod1_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountPeriod1") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountPeriod1_TimeStamp, False, UpdateSourceTypes.System)

            ' Check if the parameter name is count period 2
            If m_Last_CountPeriod2_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountPeriod2_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountPeriod2_TimeStamp = DateTime.Now()
                End If
                m_Last_CountPeriod2_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountPeriod2"
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountPeriod2), m_Last_CountPeriod2_TimeStamp, False)

            objectToPass = m_CountPeriod2
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountPeriod2_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountPeriod2") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountPeriod2_TimeStamp, False, UpdateSourceTypes.System)

            ' Check if the parameter name is count total
            If m_Last_CountTotal_TimeStampSet = False Then
                If TimeStampIsUTC = True Then
                    m_Last_CountTotal_TimeStamp = DateTime.UtcNow()
                Else
                    m_Last_CountTotal_TimeStamp = DateTime.Now()
                End If
                m_Last_CountTotal_TimeStampSet = True
            End If

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountTotal"
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountTotal), m_Last_CountTotal_TimeStamp, False)

            objectToPass = m_CountTotal
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountTotal_TimeStamp, False)

            If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountTotal") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountTotal_TimeStamp, False, UpdateSourceTypes.System)

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: RefreshValues: Exception: " & ex.Message)
        End Try

    End Sub
#End Region

#Region "Reset Time On And Count"
    ''' <summary>
    ''' Disabling always resets and publishes zeros, even when counting is already disabled.
    ''' Enabling replays the last input only when the flag actually changes. ResetValues left
    ''' m_PreviousValue False, so a held True starts a new cycle at the moment of re-enable, and a
    ''' held False does nothing.
    ''' </summary>
    Friend Sub ResetTimeOnAndCount(DisableTimeOnAndCount As Boolean)

        Try

            ' Visual Basic names are not case sensitive, so this local hides the SetValue method.
            ' The replay below must call Me.SetValue to reach the method and not the Boolean.
            Dim setValue As Boolean = False
            'Set the disable flag status and previous value.

            'Check if it is a change in value
            If m_DisableTimeOnAndCount <> DisableTimeOnAndCount Then setValue = True

            ' Stored before ResetValues or SetValue runs, so the replayed SetValue sees counting
            ' as enabled and does not exit early.
            m_DisableTimeOnAndCount = DisableTimeOnAndCount

            'Re-enable flag when false.

            'Check if set to true and require a reset
            If DisableTimeOnAndCount = True Then
                'Reset all the properties and tag server values
                ResetValues()
            Else
                'This will only be value if a change has been observed
                If setValue = True Then
                    Me.SetValue(m_PreviousValueForDisable)
                End If
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: ResetTimeOnAndCount: Main Exception: " & ex.Message)

        End Try

    End Sub

    ''' <summary>
    ''' Clears every value, total, count and queue and publishes the zeros. m_PreviousValue is set
    ''' False, so the next True input is a rising edge.
    ''' </summary>
    Friend Sub ResetValues()

        ' This method is run by the ResetTimeOnAndCount method or directly from a reset command to reset the time on and count parameter

        Try
            'Reset the values
            'Total Values
            m_TimeOn = 0
            m_TimeOnCurrentDay = 0
            m_TimeOnPeriod1 = 0
            m_TimeOnPeriod2 = 0
            m_PreviousValue = False

            'Holds the array of cycle times
            m_CurrentDayTimeOnArray.Clear()
            'Holds the total of all the cycle times
            m_CurrentDayTimeOnTotal = 0

            'Holds the array of cycle times
            m_Period1TimeOnArray.Clear()
            'Holds the total of all the cycle times
            m_Period1TimeOnTotal = 0

            'Holds the array of cycle times
            m_Period2TimeOnArray.Clear()
            'Holds the total of all the cycle times
            m_Period2TimeOnTotal = 0

            'Holds the total of all the cycle times
            m_TotalTimeOnTotal = 0

            m_TimeOnTotal = 0

            m_CountCurrentDay = 0
            m_CountPeriod1 = 0
            m_CountPeriod2 = 0
            m_CountTotal = 0

            'Update the time on items
            Try
                'Current on time value
                If m_Last_TimeOn_TimeStampSet = False Then
                    ' The zeros are published under the stored timestamps. Now is stamped only for
                    ' a value that has never been published. The Set_* helpers, which always stamp
                    ' now, are not used here.
                    If TimeStampIsUTC = True Then
                        m_Last_TimeOn_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_TimeOn_TimeStamp = DateTime.Now()
                    End If
                    m_Last_TimeOn_TimeStampSet = True
                End If

                Dim TagPath As String
                Dim objectToPass As Object
                Dim doubleToPass As Double

                TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOn"
                doubleToPass = ReturnUnitsValue(m_TimeOn)
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOn_TimeStamp, True)

                objectToPass = doubleToPass
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOn_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOn") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOn_TimeStamp, True, UpdateSourceTypes.Cache)

                'Current day on time value
                If m_Last_TimeOnCurrentDay_TimeStampSet = False Then
                    If TimeStampIsUTC = True Then
                        m_Last_TimeOnCurrentDay_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_TimeOnCurrentDay_TimeStamp = DateTime.Now()
                    End If
                    m_Last_TimeOnCurrentDay_TimeStampSet = True
                End If

                TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnCurrentDay"
                doubleToPass = ReturnUnitsValue(m_TimeOnCurrentDay)
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnCurrentDay_TimeStamp, True)

                objectToPass = doubleToPass
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnCurrentDay_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnCurrentDay") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnCurrentDay_TimeStamp, True, UpdateSourceTypes.Cache)


                'Check and set period 1 time on
                If m_Last_TimeOnPeriod1_TimeStampSet = False Then
                    If TimeStampIsUTC = True Then
                        m_Last_TimeOnPeriod1_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_TimeOnPeriod1_TimeStamp = DateTime.Now()
                    End If
                    m_Last_TimeOnPeriod1_TimeStampSet = True
                End If

                TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod1"
                doubleToPass = ReturnUnitsValue(m_TimeOnPeriod1)
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnPeriod1_TimeStamp, True)

                objectToPass = m_TimeOnPeriod1
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnPeriod1_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnPeriod1") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnPeriod1_TimeStamp, True, UpdateSourceTypes.Cache)

                'Check and set period 2 time on
                If m_Last_TimeOnPeriod2_TimeStampSet = False Then
                    If TimeStampIsUTC = True Then
                        m_Last_TimeOnPeriod2_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_TimeOnPeriod2_TimeStamp = DateTime.Now()
                    End If
                    m_Last_TimeOnPeriod2_TimeStampSet = True
                End If

                TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod2"
                doubleToPass = ReturnUnitsValue(m_TimeOnPeriod2)
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnPeriod2_TimeStamp, True)

                objectToPass = doubleToPass
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnPeriod2_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnPeriod2") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnPeriod2_TimeStamp, True, UpdateSourceTypes.Cache)

                'Check and set total time on
                If m_Last_TimeOnTotal_TimeStampSet = False Then
                    If TimeStampIsUTC = True Then
                        m_Last_TimeOnTotal_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_TimeOnTotal_TimeStamp = DateTime.Now()
                    End If
                    m_Last_TimeOnTotal_TimeStampSet = True
                End If

                TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnTotal"
                doubleToPass = ReturnUnitsValue(m_TimeOnTotal)
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnTotal_TimeStamp, True)

                objectToPass = doubleToPass
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnTotal_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnTotal") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnTotal_TimeStamp, True, UpdateSourceTypes.Cache)


                'Check and set current day count
                If m_Last_CountCurrentDay_TimeStampSet = False Then
                    If TimeStampIsUTC = True Then
                        m_Last_CountCurrentDay_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_CountCurrentDay_TimeStamp = DateTime.Now()
                    End If
                    m_Last_CountCurrentDay_TimeStampSet = True
                End If

                TagPath = m_FullTagPath & "." & m_ParameterType & "CountCurrentDay"
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountCurrentDay), m_Last_CountCurrentDay_TimeStamp, True)

                objectToPass = m_CountCurrentDay
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountCurrentDay_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountCurrentDay") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountCurrentDay_TimeStamp, True, UpdateSourceTypes.Cache)

                'Check and set period 1 count
                If m_Last_CountPeriod1_TimeStampSet = False Then
                    If TimeStampIsUTC = True Then
                        m_Last_CountPeriod1_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_CountPeriod1_TimeStamp = DateTime.Now()
                    End If
                    m_Last_CountPeriod1_TimeStampSet = True
                End If

                TagPath = m_FullTagPath & "." & m_ParameterType & "CountPeriod1"
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountPeriod1), m_Last_CountPeriod1_TimeStamp, True)

                objectToPass = m_CountPeriod1
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountPeriod1_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountPeriod1") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountPeriod1_TimeStamp, True, UpdateSourceTypes.Cache)

                'Check and set period 2 count
                If m_Last_CountPeriod2_TimeStampSet = False Then
                    If TimeStampIsUTC = True Then
                        m_Last_CountPeriod2_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_CountPeriod2_TimeStamp = DateTime.Now()
                    End If
                    m_Last_CountPeriod2_TimeStampSet = True
                End If

                TagPath = m_FullTagPath & "." & m_ParameterType & "CountPeriod2"
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountPeriod2), m_Last_CountPeriod2_TimeStamp, True)

                objectToPass = m_CountPeriod2
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountPeriod2_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountPeriod2") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountPeriod2_TimeStamp, True, UpdateSourceTypes.Cache)

                'Check and set total count
                If m_Last_CountTotal_TimeStampSet = False Then
                    If TimeStampIsUTC = True Then
                        m_Last_CountTotal_TimeStamp = DateTime.UtcNow()
                    Else
                        m_Last_CountTotal_TimeStamp = DateTime.Now()
                    End If
                    m_Last_CountTotal_TimeStampSet = True
                End If

                TagPath = m_FullTagPath & "." & m_ParameterType & "CountTotal"
                'Refresh Trends
                If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountTotal), m_Last_CountTotal_TimeStamp, True)

                objectToPass = m_CountTotal
                'Get the trend points for numeric value update
                ' Update the Logs
                If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountTotal_TimeStamp, True)

                If m_ClientItemsHashSet IsNot Nothing AndAlso m_ClientItemsHashSet.Contains(m_ParameterType & "CountTotal") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountTotal_TimeStamp, True, UpdateSourceTypes.Cache)

            Catch ex As Exception
                If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: ResetValues: Exception: " & ex.Message)

            End Try

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: ResetValues: Main Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#Region "Set Tag Values"

#Region "Time On "
    ''' <summary>
    ''' Stores the value, stamps it with now on the configured clock, then pushes it to the trend
    ''' (trend points only), the data log (when LogHostDataExists) and clients that registered this
    ''' name. Every call publishes, even an unchanged value. An exception is logged and swallowed,
    ''' so the stored value can change while a push does not.
    ''' </summary>
    Private Sub Set_TimeOn_Value(newValue As Double)

        Try

            m_TimeOn = newValue

            ' Stamped on every set, so the refresh paths republish with the time of the last
            ' change.
            If TimeStampIsUTC = True Then
                m_Last_TimeOn_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_TimeOn_TimeStamp = DateTime.Now()
            End If
            m_Last_TimeOn_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object
            Dim doubleToPass As Double

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOn"
            doubleToPass = ReturnUnitsValue(m_TimeOn)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOn_TimeStamp, True)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOn_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOn") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOn_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_TimeOn_Value: Exception: " & ex.Message)

        End Try

    End Sub

#End Region

#Region "Time On Current Day"
    Private Sub Set_TimeOnCurrentDay_Value(newValue As Double)

        Try

            m_TimeOnCurrentDay = newValue

            If TimeStampIsUTC = True Then
                m_Last_TimeOnCurrentDay_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_TimeOnCurrentDay_TimeStamp = DateTime.Now()
            End If
            m_Last_TimeOnCurrentDay_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object
            Dim doubleToPass As Double

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnCurrentDay"
            doubleToPass = ReturnUnitsValue(m_TimeOnCurrentDay)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnCurrentDay_TimeStamp, True)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnCurrentDay_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnCurrentDay") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnCurrentDay_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_TimeOnCurrentDay_Value: Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#Region "Time On Period 1"
    Private Sub Set_TimeOnPeriod1_Value(newValue As Double)

        Try

            m_TimeOnPeriod1 = newValue

            If TimeStampIsUTC = True Then
                m_Last_TimeOnPeriod1_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_TimeOnPeriod1_TimeStamp = DateTime.Now()
            End If
            m_Last_TimeOnPeriod1_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object
            Dim doubleToPass As Double

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod1"
            doubleToPass = ReturnUnitsValue(m_TimeOnPeriod1)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnPeriod1_TimeStamp, True)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnPeriod1_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnPeriod1") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnPeriod1_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_TimeOnPeriod1_Value: Exception: " & ex.Message)

        End Try

    End Sub

#End Region

#Region "Time On Period 2"
    Private Sub Set_TimeOnPeriod2_Value(newValue As Double)

        Try

            m_TimeOnPeriod2 = newValue

            If TimeStampIsUTC = True Then
                m_Last_TimeOnPeriod2_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_TimeOnPeriod2_TimeStamp = DateTime.Now()
            End If
            m_Last_TimeOnPeriod2_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object
            Dim doubleToPass As Double

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnPeriod2"
            doubleToPass = ReturnUnitsValue(m_TimeOnPeriod2)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnPeriod2_TimeStamp, True)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnPeriod2_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnPeriod2") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnPeriod2_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_TimeOnPeriod2_Value: Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#Region "Time On Total"
    Private Sub Set_TimeOnTotal_Value(newValue As Double)

        Try

            m_TimeOnTotal = newValue

            If TimeStampIsUTC = True Then
                m_Last_TimeOnTotal_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_TimeOnTotal_TimeStamp = DateTime.Now()
            End If
            m_Last_TimeOnTotal_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object
            Dim doubleToPass As Double

            TagPath = m_FullTagPath & "." & m_ParameterType & "TimeOnTotal"
            doubleToPass = ReturnUnitsValue(m_TimeOnTotal)
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, doubleToPass, m_Last_TimeOnTotal_TimeStamp, True)

            objectToPass = doubleToPass
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_TimeOnTotal_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "TimeOnTotal") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_TimeOnTotal_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_TimeOnTotal_Value: Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#Region "Count Current Day"
    Private Sub Set_CountCurrentDay_Value(newValue As Integer)

        Try

            m_CountCurrentDay = newValue

            If TimeStampIsUTC = True Then
                m_Last_CountCurrentDay_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_CountCurrentDay_TimeStamp = DateTime.Now()
            End If
            m_Last_CountCurrentDay_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountCurrentDay"
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountCurrentDay), m_Last_CountCurrentDay_TimeStamp, True)

            objectToPass = m_CountCurrentDay
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountCurrentDay_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "CountCurrentDay") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountCurrentDay_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_CountCurrentDay_Value: Exception: " & ex.Message)

        End Try

    End Sub

#End Region

#Region "Count Period 1"
    Private Sub Set_CountPeriod1_Value(newValue As Integer)

        Try

            ' A disabled period, with Period1Minutes of 0 or less, always reports a count of 0,
            ' whatever the caller passes.
            If m_Period1Minutes > 0 Then
                m_CountPeriod1 = newValue
            Else
                m_CountPeriod1 = 0
            End If

            If TimeStampIsUTC = True Then
                m_Last_CountPeriod1_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_CountPeriod1_TimeStamp = DateTime.Now()
            End If
            m_Last_CountPeriod1_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountPeriod1"
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountPeriod1), m_Last_CountPeriod1_TimeStamp, True)

            objectToPass = m_CountPeriod1
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountPeriod1_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "CountPeriod1") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountPeriod1_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_CountPeriod1_Value: Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#Region "Count Period 2"
    Private Sub Set_CountPeriod2_Value(newValue As Integer)

        Try

            ' A disabled period, with Period2Minutes of 0 or less, always reports a count of 0.
            If m_Period2Minutes > 0 Then
                m_CountPeriod2 = newValue
            Else
                m_CountPeriod2 = 0
            End If

            If TimeStampIsUTC = True Then
                m_Last_CountPeriod2_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_CountPeriod2_TimeStamp = DateTime.Now()
            End If
            m_Last_CountPeriod2_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountPeriod2"
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountPeriod2), m_Last_CountPeriod2_TimeStamp, True)

            objectToPass = m_CountPeriod2
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountPeriod2_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "CountPeriod2") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountPeriod2_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_CountPeriod2_Value: Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#Region "Count Total"
    Private Sub Set_CountTotal_Value(newValue As Integer)

        Try

            m_CountTotal = newValue

            If TimeStampIsUTC = True Then
                m_Last_CountTotal_TimeStamp = DateTime.UtcNow()
            Else
                m_Last_CountTotal_TimeStamp = DateTime.Now()
            End If
            m_Last_CountTotal_TimeStampSet = True

            Dim TagPath As String
            Dim objectToPass As Object

            TagPath = m_FullTagPath & "." & m_ParameterType & "CountTotal"
            'Refresh Trends
            If m_IsTrendPoint = True Then OASTrends.UpdateTrendData(TagPath, Convert.ToDouble(m_CountTotal), m_Last_CountTotal_TimeStamp, True)

            objectToPass = m_CountTotal
            'Get the trend points for numeric value update
            ' Update the Logs
            If LogHostDataExists = True Then OASDataLog.UpdateLogData(TagPath, objectToPass, m_Last_CountTotal_TimeStamp, True)

            If m_ClientItemsHashSet IsNot Nothing Then
                If m_ClientItemsHashSet.Contains(m_ParameterType & "CountTotal") Then OASClientTags.UpdateClientTagData(TagPath, objectToPass, m_Last_CountTotal_TimeStamp, True, UpdateSourceTypes.Cache)
            End If

        Catch ex As Exception
            If m_LogErrors = True Then LogError("ClassTimeOnAndCountParameter: Set_CountTotal_Value: Exception: " & ex.Message)

        End Try

    End Sub
#End Region

#End Region

#Region "Read Write Properties"

#Region "Is Trend Point"
    Property IsTrendPoint() As Boolean
        Get
            Return m_IsTrendPoint
        End Get
        Set(ByVal value As Boolean)
            m_IsTrendPoint = value
        End Set
    End Property
#End Region

#Region "Time On Units"
    ''' <summary>
    ''' Changing units affects only later publishes. The stored minutes do not change.
    ''' </summary>
    Property TimeOnUnits() As TimeOnTypes
        Get
            Return m_TimeOnUnits
        End Get
        Set(ByVal value As TimeOnTypes)
            m_TimeOnUnits = value
            If m_TimeOnUnits = TimeOnTypes.Minutes Then
                m_CheckTimeOnUnits = False
            Else
                m_CheckTimeOnUnits = True

            End If

        End Set
    End Property
#End Region

#Region "Full Tag Path"
    Property FullTagPath() As String
        Get
            Return m_FullTagPath
        End Get
        Set(ByVal value As String)
            ' Stores the value as given. The constructor's leading-dot strip is not applied here.
            m_FullTagPath = value
        End Set
    End Property
#End Region

#Region "Day Reset Hour"
    Property DayResetHour() As Integer
        Get
            Return m_DayResetHour
        End Get
        Set(ByVal value As Integer)
            ' Clearing the last reset day lets a new reset time fire on the same day. Example: a
            ' reset done at 06:00 on the 5th, then moved to 07:00. Without clearing, 07:00 on the
            ' 5th would be skipped because 5 is stored.
            If m_DayResetHour <> value Then m_LastCurrentDayResetDay = 0
            m_DayResetHour = value
        End Set
    End Property
#End Region

#Region "Day Reset Minute"
    Property DayResetMinute() As Integer
        Get
            Return m_DayResetMinute
        End Get
        Set(ByVal value As Integer)
            ' Same rule as the hour: a new minute clears the last reset day.
            If m_DayResetMinute <> value Then m_LastCurrentDayResetDay = 0
            m_DayResetMinute = value
        End Set
    End Property
#End Region

#Region "Period 1 Minutes"
    Property Period1Minutes() As Double
        Get
            Return m_Period1Minutes
        End Get
        Set(ByVal value As Double)
            ' The queue is not rebuilt when the period changes. The new window applies from the
            ' next UpdateUTCTime call, which still drops at most one expired segment per call.
            m_Period1Minutes = value
        End Set
    End Property
#End Region

#Region "Period 2 Minutes"
    Property Period2Minutes() As Double
        Get
            Return m_Period2Minutes
        End Get
        Set(ByVal value As Double)
            m_Period2Minutes = value
        End Set
    End Property
#End Region
    'Returns the actual time on value based on the units selected
    '  This method does not adjust the count values.
    Private Function ReturnUnitsValue(RawValue As Double) As Double

        'Check if the set time on units value needs to be checked
        If m_CheckTimeOnUnits = False Then
            'No, so just set it to the plain vanilla value
            Return RawValue
        End If

        'Yes, so determine which units vaule is set
        Select Case m_TimeOnUnits
            ' Stored minutes divided by 60: 90 minutes is published as 1.5 hours.
            Case TimeOnTypes.Hours
                RawValue = RawValue / 60
                Return RawValue
            Case TimeOnTypes.Seconds
                ' Stored minutes times 60: 90 minutes is published as 5400 seconds.
                RawValue = RawValue * 60
                Return RawValue
            ' Any other enum value passes through unchanged, as minutes.
            Case Else
                Return RawValue
        End Select

    End Function

#End Region

#Region "Special Debug Methods"
    ''' <summary>
    ''' Queue lengths per window, for diagnostics.
    ''' </summary>
    Friend Function GetNumberOfTimesString() As String

        Dim myReturnString As String = ""
        myReturnString &= " Tag: " & m_FullTagPath & "." & m_ParameterType & Chr(13) & Chr(10)
        myReturnString &= " Period 1 Times: " & m_Period1TimeOnArray.Count.ToString & Chr(13) & Chr(10)
        myReturnString &= " Period 2 Times: " & m_Period2TimeOnArray.Count.ToString & Chr(13) & Chr(10)
        myReturnString &= " Current Day Times: " & m_CurrentDayTimeOnArray.Count.ToString & Chr(13) & Chr(10) & Chr(13) & Chr(10)
        Return myReturnString

    End Function

    ''' <summary>
    ''' The sum of queued segments across the three queues. One completed cycle can sit in each
    ''' queue, so it can count up to three times here.
    ''' </summary>
    Friend Function GetNumberOfTimesCount() As Integer

        Dim myReturnInteger As Integer
        myReturnInteger = m_Period1TimeOnArray.Count + m_Period2TimeOnArray.Count + m_CurrentDayTimeOnArray.Count
        Return myReturnInteger

    End Function

#End Region

    ''' <summary>
    ''' Stored values are minutes; these select the published unit. Hours is 0, so a TimeOnTypes
    ''' value that was never set means Hours.
    ''' </summary>
    Public Enum TimeOnTypes
        Hours = 0
        Minutes = 1
        Seconds = 2
    End Enum

End Class
