' Keeps a running total for a parameter tag. UpdateTotal receives a UTC time and uses the local
' clock to decide whether a daily or monthly reset is due. While the totalizer is active, enabled
' and has a gain set, and the tag quality is good, it adds value times gain once for each whole
' sample period that has elapsed. GetBaseDate aligns a time down to a sample-rate boundary, so
' periods start on whole seconds, minutes or hours. Total, TotalSamples and TotalAverage are
' posted only when CheckForNeedsPosting asks for each, and a pending reset goes through ResetTotal
' instead of posting.
Option Strict Off
Option Explicit On

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.Serialization
Imports ZalreZo.ModuleCommon
Imports ZalreZo.OASClientTags
Imports System.Diagnostics

Partial Friend Class ClassParameter
    Implements ISerializable


#Region "Total"

    ''' <summary>
    ''' Returns TimeStamp truncated down to a multiple of UpdateRate (in seconds), with the unit
    ''' picked by the size of the rate; on any exception it logs and returns TimeStamp unchanged.
    ''' </summary>
    Private Function GetBaseDate(ByVal TimeStamp As Date, ByVal UpdateRate As Double) As Date

        Try
            Dim TempBaseDate As Date
            Dim Offset As TimeSpan

            ' Rates of one second or less only drop the fraction of a second, so 10:15:37.250
            ' becomes 10:15:37.
            If UpdateRate <= 1 Then
                'use seconds
                Offset = System.TimeSpan.FromTicks(TimeStamp.Ticks Mod System.TimeSpan.TicksPerSecond)
                TempBaseDate = TimeStamp.Subtract(Offset)

                ' m_SystemErrorSimulation01 latches after a failure, so the recovery "Main OK"
                ' message is logged once, on the next success, and not on every call.
                If m_SystemErrorSimulation01 Then
                    m_SystemErrorSimulation01 = False
                    OASLogs.LogSystemError(0, False, "Simulation", m_FullTagPath, "Simulation - 1", 1, "GetBaseDate: Main OK", False, False, "")
                End If

                Return TempBaseDate
            Else
                'rate should already be in seconds
                Dim RateToUse As Integer = UpdateRate / 1
                If UpdateRate <= 60 Then
                    'nearest seconds
                    TempBaseDate = TimeStamp
                    ' With a rate of 10, 10:15:37.250 loses 7 seconds here and 0.25 seconds below,
                    ' giving 10:15:30.
                    Offset = System.TimeSpan.FromSeconds(TimeStamp.Second Mod RateToUse)
                    TempBaseDate = TempBaseDate.Subtract(Offset)
                    Offset = System.TimeSpan.FromTicks(TimeStamp.Ticks Mod System.TimeSpan.TicksPerSecond)
                    TempBaseDate = TempBaseDate.Subtract(Offset)

                    If m_SystemErrorSimulation01 Then
                        m_SystemErrorSimulation01 = False
                        OASLogs.LogSystemError(0, False, "Simulation", m_FullTagPath, "Simulation - 1", 1, "GetBaseDate: Main OK", False, False, "")
                    End If

                    Return TempBaseDate
                End If

                ' Rates up to an hour are rounded to whole minutes, so 300 gives 5 and any rate
                ' above 60 gives at least 1.
                Dim MinutesToUse As Integer = UpdateRate / 60
                If UpdateRate <= 3600 Then
                    'nearest minutes
                    TempBaseDate = TimeStamp
                    ' With 5 minutes, 10:17:42 loses 2 minutes, then 42 seconds and the fraction,
                    ' giving 10:15:00.
                    Offset = System.TimeSpan.FromMinutes(TimeStamp.Minute Mod MinutesToUse)
                    TempBaseDate = TempBaseDate.Subtract(Offset)
                    Offset = System.TimeSpan.FromSeconds(TimeStamp.Second)
                    TempBaseDate = TempBaseDate.Subtract(Offset)
                    Offset = System.TimeSpan.FromTicks(TimeStamp.Ticks Mod System.TimeSpan.TicksPerSecond)
                    TempBaseDate = TempBaseDate.Subtract(Offset)

                    If m_SystemErrorSimulation01 Then
                        m_SystemErrorSimulation01 = False
                        OASLogs.LogSystemError(0, False, "Simulation", m_FullTagPath, "Simulation - 1", 1, "GetBaseDate: Main OK", False, False, "")
                    End If

                    Return TempBaseDate
                End If

                'nearest hours
                Dim HoursToUse As Integer = UpdateRate / 3600

                TempBaseDate = TimeStamp
                ' Hours work the same way: a rate of 7200 gives 2, so 13:25 aligns to 12:00.
                Offset = System.TimeSpan.FromHours(TimeStamp.Hour Mod HoursToUse)
                TempBaseDate = TempBaseDate.Subtract(Offset)
                Offset = System.TimeSpan.FromMinutes(TimeStamp.Minute)
                TempBaseDate = TempBaseDate.Subtract(Offset)
                Offset = System.TimeSpan.FromSeconds(TimeStamp.Second)
                TempBaseDate = TempBaseDate.Subtract(Offset)
                Offset = System.TimeSpan.FromTicks(TimeStamp.Ticks Mod System.TimeSpan.TicksPerSecond)
                TempBaseDate = TempBaseDate.Subtract(Offset)

                If m_SystemErrorSimulation01 Then
                    m_SystemErrorSimulation01 = False
                    OASLogs.LogSystemError(0, False, "Simulation", m_FullTagPath, "Simulation - 1", 1, "GetBaseDate: Main OK", False, False, "")
                End If

                Return TempBaseDate
            End If
        Catch ex As Exception
            OASLogs.LogSystemErrorWithStack(0, True, "Simulation", m_FullTagPath, "Simulation - 1", 1, "GetBaseDate: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            ' Setting the latch here is what makes the next successful alignment log its recovery
            ' message.
            m_SystemErrorSimulation01 = True
            Return TimeStamp
        End Try
    End Function

    Friend Sub UpdateTotal(ByVal utcTime As Date)

        'Net total

        Dim Time As Date


        ' Time is used only as the timestamp on posted values, while reset scheduling below always
        ' reads the local clock.
        If TimeStampIsUTC Then
            Time = utcTime
        Else
            Time = utcTime.ToLocalTime
        End If

        'totalizer is not enabled for this tag at all
        If m_ParameterTotal Is Nothing Then
            ' With no totalizer object, Total is still posted as Nothing with the flag False, so
            ' clients do not keep a stale value.
            If CheckForNeedsPosting("Total") Then UpdateClientTagData(m_FullTagPath & ".Total", Nothing, Time, False, 192)
            Exit Sub
        End If

        With m_ParameterTotal

            ' A pending reset is not scheduled again; it stays set until ResetTotal runs on one of
            ' the paths below.
            If Not .NeedsReset Then
                If .m_Reset_Daily Or .m_Reset_Monthly Then
                    ' Recording the day of year stops a second reset within the same reset minute.
                    ' On a monthly schedule this is recorded only on day 1, so other days are
                    ' checked again each day.
                    If .LastResetDayOfYear <> utcTime.ToLocalTime.DayOfYear Then
                        If .m_Reset_Hour = utcTime.ToLocalTime.Hour Then
                            If .m_Reset_Minute = utcTime.ToLocalTime.Minute Then
                                'this is the time to reset the total
                                If .m_Reset_Daily Then
                                    'daily reset. 
                                    .LastResetDayOfYear = utcTime.ToLocalTime.DayOfYear
                                    .NeedsReset = True
                                Else
                                    'monthly reset
                                    If utcTime.ToLocalTime.Day = 1 Then
                                        'this is the first day of the month so reset
                                        .LastResetDayOfYear = utcTime.ToLocalTime.DayOfYear
                                        .NeedsReset = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' Every early exit still applies a pending reset, so a reset due while totalizing is
            ' paused is not lost.
            If Not .IsActive Then
                'we're not doing any totalizing right now
                If .NeedsReset Then ResetTotal()
                'exit if count is not active
                Exit Sub
            ElseIf Not .m_Enable Then
                'count is disabled
                If .NeedsReset Then ResetTotal()
                Exit Sub
            ElseIf Not .Gain_Set Then
                'gain is not set
                If .NeedsReset Then ResetTotal()
                Exit Sub
            ElseIf Not Quality Then
                'quality is bad
                If .NeedsReset Then ResetTotal()
                Exit Sub
            Else
                'now save the value

                If Not .Last_Sample_Time_Set Then
                    ' The first sample period starts on an aligned boundary, not at the raw call
                    ' time.
                    .Last_Sample_Time_Set = True
                    .Last_Sample_Time = GetBaseDate(utcTime, .m_Sample_Rate)
                End If
                Try
                    ' If more than one period plus 10 seconds has passed, the missed periods are
                    ' dropped and alignment restarts from now, not backfilled.
                    If .Last_Sample_Time.AddSeconds(.m_Sample_Rate + 10) < utcTime Then
                        'more than 10 seconds past the last sample
                        .Last_Sample_Time = GetBaseDate(utcTime, .m_Sample_Rate)
                    ' utcTime at or after one period before the last sample time is treated as
                    ' normal. Anything earlier means the clock went back, so alignment restarts.
                    ElseIf .Last_Sample_Time.AddSeconds(-.m_Sample_Rate) <= utcTime Then
                        'this sample is in the same period
                    Else
                        'this sample is earlier than the previous period
                        .Last_Sample_Time = GetBaseDate(utcTime, .m_Sample_Rate)
                    End If

                    ' Adds one sample for each period boundary passed. With a rate of 5, a last
                    ' time of 10:00:00 and utcTime 10:00:12, samples are added at 10:00:05 and
                    ' 10:00:10, leaving the last time at 10:00:10.
                    Do Until .Last_Sample_Time.AddSeconds(.m_Sample_Rate) >= utcTime
                        'add this sample to the existing total
                        .Total += CDbl(m_ValueToUse) * .Gain
                        .TotalSamples += 1

                        .Last_Sample_Time = .Last_Sample_Time.AddSeconds(.m_Sample_Rate)
                    Loop
                    ' Samples from this call are added before a pending reset clears them, and
                    ' nothing is posted on a reset pass.
                    If .NeedsReset Then
                        ResetTotal()
                    Else
                        'send the parameter total
                        If CheckForNeedsPosting("Total") Then UpdateClientTagData(m_FullTagPath & ".Total", .Total, Time, True, 192)

                        If CheckForNeedsPosting("TotalSamples") Then UpdateClientTagData(m_FullTagPath & ".TotalSamples", .TotalSamples, Time, True, 192)


                        If CheckForNeedsPosting("TotalAverage") Then
                            Dim TotalAverage As Double = 0
                            ' With zero samples the average is posted as 0 instead of dividing by
                            ' a zero count.
                            If .TotalSamples > 0 Then

                                TotalAverage = .Total / .TotalSamples
                            End If
                            UpdateClientTagData(m_FullTagPath & ".TotalAverage", TotalAverage, Time, True, 192)
                        End If
                    End If

                Catch ex As Exception
                    ' Any failure while sampling or posting posts Total as Nothing with the flag
                    ' False, leaving the stored total and sample time as they were at the point of
                    ' failure.
                    If CheckForNeedsPosting("Total") Then UpdateClientTagData(m_FullTagPath & ".Total", Nothing, Time, False, 192)
                End Try

            End If
        End With

    End Sub

#End Region


End Class
