' Keeps a rolling buffer of timestamped numeric samples for one tag and computes their
' time-weighted average over the last TimeFrame seconds. AddValue appends samples in strictly
' rising UTC order and records the seconds since the previous sample. GetAvg trims samples that
' fall wholly before the window, then weights each value by how long it held until the next
' sample. The three private lists are parallel: index i in each refers to the same sample, so they
' are always changed together.
Imports System.Diagnostics.CodeAnalysis

<SuppressMessage("Microsoft.Naming", "CA1726")>
Public Class ClassTagAndTimeFrame
    'Setup Local Average Tag

    Friend TagName As String
    Friend TimeFrame As Double 'Time in seconds to store. Once the times exceed this value then Average will be calculated
    Friend CountNumber As Integer 'Set to the Tag Count add 1 (Keep alive Tag)

    ''' <summary>
    ''' The value, its UTC time, and the seconds since the prior sample (0 for the first entry);
    ''' GetAvg multiplies value i by the gap stored at i + 1.
    ''' </summary>
    Private m_ValuesForAVG As List(Of Object) = New List(Of Object)
    Private m_TimesForAVG As List(Of Object) = New List(Of Object)
    Private m_TimeDiffForAVG As List(Of Object) = New List(Of Object)

    Friend CalcVariable As String = ""

    Sub New(ByVal NewTagName As String, ByVal NewTimeFrame As Double, ByVal NewCountNumber As Integer)

        TagName = NewTagName
        TimeFrame = NewTimeFrame
        CountNumber = NewCountNumber

        ' CalcVariable is built once here, so later changes to TagName or CountNumber do not
        ' update it.
        CalcVariable = CleanTagName(NewTagName) & "_avgCalcVar" & CountNumber.ToString

    End Sub

    Friend Sub AddValue(ByVal NewValue As Object, ByVal NewTimeStamp As Date)

        'Add Value To Storage
        'Assume New Value Should Be The Same As The Last Value

        If NewValue Is Nothing Then Exit Sub

        Try

            If NewTimeStamp.Kind <> DateTimeKind.Utc Then
                NewTimeStamp = NewTimeStamp.ToUniversalTime
            End If

            ' The value -987654321 is a reset sentinel and is never stored.
            If Convert.ToDouble(NewValue) = -987654321 Then
                'Reset Values If Think Disconnected - Keep Alive Tag
                m_ValuesForAVG.Clear()
                m_TimeDiffForAVG.Clear()
                m_TimesForAVG.Clear()
                Exit Sub
            End If

            '2 - Remove Any Old Data
            If m_ValuesForAVG.Count > 0 Then
                Dim TempOldTime As Date = m_TimesForAVG(m_TimesForAVG.Count - 1)
                If NewTimeStamp <= TempOldTime Then

                    If NewTimeStamp < Date.UtcNow.AddSeconds(-TimeFrame) Or TempOldTime < Date.UtcNow.AddSeconds(-TimeFrame) Then
                        '4 - Clear We Have Invalid Data / Reset The Timers
                        m_ValuesForAVG.Clear()
                        m_TimeDiffForAVG.Clear()
                        m_TimesForAVG.Clear()
                    Else
                        NewTimeStamp = TempOldTime.AddSeconds(0.001)
                    End If
                End If
            End If

            'Add Value
            If m_ValuesForAVG.Count > 0 Then
                Dim TempLastTime As Date = m_TimesForAVG(m_TimesForAVG.Count - 1)
                m_ValuesForAVG.Add(NewValue)
                m_TimesForAVG.Add(NewTimeStamp)
                Dim TempTimeSpan As TimeSpan = NewTimeStamp.Subtract(TempLastTime)
                m_TimeDiffForAVG.Add(TempTimeSpan.TotalSeconds)
            Else
                m_ValuesForAVG.Add(NewValue)
                m_TimesForAVG.Add(NewTimeStamp)
                m_TimeDiffForAVG.Add(0)
            End If



        Catch ex As Exception

        End Try


    End Sub

    Friend Function GetCount() As Integer
        Return m_ValuesForAVG.Count
    End Function

    ''' <summary>
    ''' Returns 0 with IsValid False when the buffer is empty, when TimeFrame is zero or negative,
    ''' or when a value fails to convert; a single sample is returned as its own average.
    ''' localLastTime marks the window end and is compared with UTC stored times.
    ''' </summary>
    Friend Function GetAvg(localLastTime As Date, ByRef IsValid As Boolean) As Double
        'Get Average

        Dim NewAvg As Double

        If m_ValuesForAVG.Count < 1 Then
            IsValid = False
            Return 0
        End If

        If TimeFrame <= 0 Then
            Try
                If m_ValuesForAVG.Count > 1 Then
                    m_ValuesForAVG.Clear()
                    m_TimesForAVG.Clear()
                    m_TimeDiffForAVG.Clear()
                End If
            Catch
            End Try
            IsValid = False
            Return 0
        End If

        Try

            If m_ValuesForAVG.Count = 1 Then
                IsValid = True
                Return m_ValuesForAVG(0)
            End If


            'Make sure local last time is older than latest value time
            Dim m As Integer
            Dim TempDate As Date = m_TimesForAVG(m_TimesForAVG.Count - 1)
            ' A window end earlier than the newest sample is moved just past it when both are
            ' recent, which keeps the newest sample inside the window; stale times are left as
            ' given.
            If localLastTime < TempDate Then
                If localLastTime < Date.UtcNow.AddSeconds(-TimeFrame) Or TempDate < Date.UtcNow.AddSeconds(-TimeFrame) Then
                Else
                    localLastTime = TempDate.AddSeconds(0.001)
                End If
            End If


            'Find Oldest Time
            Dim RemoveFromIndex As Integer = -1
            ' Example: TimeFrame 10, window end 100 s, threshold 90, samples at 80, 85, 88, 92 and
            ' 95. Indexes 0 and 1 are marked because the sample after each is still before 90. The
            ' loop stops at 88, since 92 is past the threshold, so 88 survives as the value in
            ' force when the window opens.
            Dim ThresholdTime As Date = localLastTime.AddSeconds(-TimeFrame)
            For m = 0 To m_ValuesForAVG.Count - 1
                Dim EarliestTime As Date = m_TimesForAVG(m)
                If EarliestTime >= ThresholdTime Then
                    Exit For
                End If
                'Always look ahead one
                If m < m_ValuesForAVG.Count - 1 Then
                    Dim NextTime As Date = m_TimesForAVG(m + 1)
                    If NextTime >= ThresholdTime Then
                        Exit For
                    End If
                    RemoveFromIndex = m
                End If
            Next

            'Need Two Points To Be Able To Average
            'Need Last Two Values

            '1 - Remove Any Old Values
            If RemoveFromIndex > -1 Then
                ' The cap keeps at least two samples for the weighted sum below.
                If RemoveFromIndex >= m_ValuesForAVG.Count - 1 Then RemoveFromIndex = m_ValuesForAVG.Count - 2
                If RemoveFromIndex >= 0 Then
                    m_ValuesForAVG.RemoveRange(0, RemoveFromIndex + 1)
                    m_TimesForAVG.RemoveRange(0, RemoveFromIndex + 1)
                    m_TimeDiffForAVG.RemoveRange(0, RemoveFromIndex + 1)
                End If
            End If

            '2 - Determine The Count
            Dim TempCount As Integer = m_ValuesForAVG.Count
            If TempCount = 1 Then
                IsValid = True
                Return m_ValuesForAVG(0)
            End If

            '3 - Do Average
            Dim TotalValue As Double = 0
            Dim TotalTime As Double = 0

            ' Each value holds until the next sample: with values a, b, c at 88, 92, 95, this
            ' gives 4a + 3b over 7 seconds.
            For m = 0 To TempCount - 2
                TotalValue += CDbl(m_ValuesForAVG(m)) * CDbl(m_TimeDiffForAVG(m + 1))
                TotalTime += CDbl(m_TimeDiffForAVG(m + 1))
            Next

            'Do Left Over Value

            TempDate = m_TimesForAVG(0)

            ' The span of the first interval that lies before the threshold is removed: 88 to 90
            ' takes off 2a, leaving 2a + 3b over 5 seconds.
            If TempDate < ThresholdTime Then
                TempDate = m_TimesForAVG(0)
                Dim LeftTempTimeSpan As TimeSpan = ThresholdTime.Subtract(TempDate)
                TotalValue -= CDbl(m_ValuesForAVG(0)) * LeftTempTimeSpan.TotalSeconds
                TotalTime -= LeftTempTimeSpan.TotalSeconds
            End If

            'Do Needed Time

            TempDate = m_TimesForAVG(TempCount - 1)
            'Replace Last Date With Current Date
            If TempDate > localLastTime Then
                ' When the newest sample is after the window end, the part past the end is removed
                ' at the rate of the value that held over it.
                Dim RightTempTimeSpan As TimeSpan = TempDate.Subtract(localLastTime)
                TotalValue -= CDbl(m_ValuesForAVG(TempCount - 2)) * RightTempTimeSpan.TotalSeconds
                TotalTime -= RightTempTimeSpan.TotalSeconds
            Else
                ' Otherwise the newest value is extended to the window end: 95 to 100 adds 5c,
                ' giving (2a + 3b + 5c) / 10 in the example.
                Dim RightTempTimeSpan As TimeSpan = localLastTime.Subtract(TempDate)
                'Graph Right To Current Time
                TotalValue += CDbl(m_ValuesForAVG(TempCount - 1)) * RightTempTimeSpan.TotalSeconds
                TotalTime += RightTempTimeSpan.TotalSeconds
            End If

            IsValid = True
            NewAvg = TotalValue / TotalTime
            Return NewAvg

        Catch
            IsValid = False
            Return 0
        End Try

    End Function


End Class
