' Keeps a rolling buffer of timestamped numeric samples for one tag and reports their moving sum,
' minimum or maximum over the last TimeFrame seconds. AddValue appends values with strictly rising
' UTC times. Each of GetMovSum, GetMovMin and GetMovMax first drops samples older than the window,
' then scans the rest with no time weighting. MOVType only chooses the CalcVariable suffix, and
' any getter can be called whatever it holds.
Imports System.Diagnostics.CodeAnalysis

<SuppressMessage("Microsoft.Naming", "CA1726")>
Public Class ClassTagAndTimeFrameMOVSUM
    'Setup Local MOV SUM Tag

    Friend TagName As String
    Friend TimeFrame As Double 'Time in seconds to store. Once the times exceed this value then SUM will be calculated
    Friend CountNumber As Integer 'Set to the Tag Count add 1 (Keep alive Tag)

    ''' <summary>
    ''' Parallel lists of values and their UTC times in rising order; every removal is applied to
    ''' both over the same range.
    ''' </summary>
    Private m_ValuesForMOVSUM As List(Of Object) = New List(Of Object)
    Private m_TimesForMOVSUM As List(Of Object) = New List(Of Object)

    Friend MOVType As MOVTypes = MOVTypes.Sum
    Friend CalcVariable As String = ""

    Sub New(ByVal NewTagName As String, ByVal NewTimeFrame As Double, ByVal NewCountNumber As Integer, ByVal NewMOVType As MOVTypes)

        TagName = NewTagName
        TimeFrame = NewTimeFrame
        CountNumber = NewCountNumber
        MOVType = NewMOVType

        ' Sum is the default suffix, so an enum value outside the three cases still gets the sum
        ' name.
        Dim EndingText As String = "_movsumCalcVar" 'Sum - Default
        Select Case MOVType
            Case MOVTypes.Max
                EndingText = "_movmaxCalcVar"
            Case MOVTypes.Min
                EndingText = "_movminCalcVar"
            Case MOVTypes.Sum
                EndingText = "_movsumCalcVar"
        End Select

        CalcVariable = CleanTagName(NewTagName) & EndingText & CountNumber.ToString

    End Sub

    Friend Sub AddValue(ByVal NewValue As Object, ByVal NewTimeStamp As Date)

        'Add Value To Storage
        'Assume New Value Should Be The Same As The Last Value

        If NewValue Is Nothing Then Exit Sub

        Try


            'Determine If Rest Is Needed
            If Convert.ToDouble(NewValue) = -987654321 Then
                'Reset Values If Think Disconnected - Keep Alive Tag
                m_ValuesForMOVSUM.Clear()
                m_TimesForMOVSUM.Clear()
                Exit Sub
            End If

            If NewTimeStamp.Kind <> DateTimeKind.Utc Then
                NewTimeStamp = NewTimeStamp.ToUniversalTime
            End If

            '2 - Remove Any Old Data
            If m_ValuesForMOVSUM.Count > 0 Then
                Dim TempOldTime As Date = m_TimesForMOVSUM(m_TimesForMOVSUM.Count - 1)
                If NewTimeStamp <= TempOldTime Then

                    ' Stale means older than the system clock's now minus TimeFrame; after a
                    ' clear, the new sample becomes the first entry.
                    If NewTimeStamp < Date.UtcNow.AddSeconds(-TimeFrame) Or TempOldTime < Date.UtcNow.AddSeconds(-TimeFrame) Then
                        '4 - Clear We Have Invalid Data / Reset The Timers
                        m_ValuesForMOVSUM.Clear()
                        m_TimesForMOVSUM.Clear()
                    Else
                        NewTimeStamp = TempOldTime.AddSeconds(0.001)
                    End If

                End If
            End If

            'Add Value
            m_ValuesForMOVSUM.Add(NewValue)
            m_TimesForMOVSUM.Add(NewTimeStamp)


        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' An empty buffer is a valid sum of 0, unlike the minimum and maximum, which report IsValid
    ''' False when there is nothing to scan. A TimeFrame of zero or less clears the buffer when it
    ''' holds more than one sample and returns invalid.
    ''' </summary>
    Friend Function GetMovSum(ByVal localLastTime As Date, ByRef IsValid As Boolean) As Double

        If TimeFrame <= 0 Then
            Try
                If m_ValuesForMOVSUM.Count > 1 Then
                    m_ValuesForMOVSUM.Clear()
                    m_TimesForMOVSUM.Clear()
                End If
            Catch
            End Try
            IsValid = False
            Return 0
        End If

        If m_ValuesForMOVSUM.Count < 1 Then
            'Has not values so just return normal
            IsValid = True
            Return 0
        End If

        Try

            'Make sure local last time is older than latest value time
            Dim m As Integer = 0
            Dim RemoveFromIndex As Integer = -1
            Dim ThresholdTime As Date = localLastTime.AddSeconds(-TimeFrame)
            Dim TempCount As Integer = m_ValuesForMOVSUM.Count
            Dim TempDate As Date = m_TimesForMOVSUM(m_TimesForMOVSUM.Count - 1)
            If localLastTime < TempDate Then
                If localLastTime < Date.UtcNow.AddSeconds(-TimeFrame) Or TempDate < Date.UtcNow.AddSeconds(-TimeFrame) Then
                Else
                    localLastTime = TempDate.AddSeconds(0.001)
                End If
            End If

            'Find Oldest Time
            If m_TimesForMOVSUM.Count > 1 Then
                ' Sample m-1 is dropped whenever sample m is still before the threshold, so one
                ' sample older than the window is kept as the value in force at its start.
                ' Example: with threshold 90 and times 80, 85, 88, 92, indexes 0 and 1 go, and the
                ' values at 88 and 92 are summed. The loop starts at 1 and never marks the last
                ' index, so the newest sample always survives.
                For m = 1 To TempCount - 1
                    If CDate(m_TimesForMOVSUM(m)) >= ThresholdTime Then
                        Exit For
                    End If
                    RemoveFromIndex = m - 1
                Next
                'Remove Any Old Timers
                If RemoveFromIndex > -1 Then
                    m_ValuesForMOVSUM.RemoveRange(0, RemoveFromIndex + 1)
                    m_TimesForMOVSUM.RemoveRange(0, RemoveFromIndex + 1)
                End If
            End If

            'Determine The Count
            TempCount = m_ValuesForMOVSUM.Count
            If TempCount > 0 Then
                IsValid = True
                Dim TotalValue As Double = 0

                ' A value CDbl cannot convert throws into the catch, and the call returns 0 with
                ' IsValid False.
                For m = 0 To TempCount - 1
                    TotalValue += CDbl(m_ValuesForMOVSUM(m))
                Next

                Return TotalValue
            Else
                IsValid = True
                Return 0
            End If

        Catch
            IsValid = False
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Same trimming as GetMovSum. Returns the smallest value left, or 0 with IsValid False when
    ''' the buffer is empty, when TimeFrame is not positive, or when a value fails to convert.
    ''' </summary>
    Friend Function GetMovMin(ByVal localLastTime As Date, ByRef IsValid As Boolean) As Double

        If TimeFrame <= 0 Then
            Try
                If m_ValuesForMOVSUM.Count > 1 Then
                    m_ValuesForMOVSUM.Clear()
                    m_TimesForMOVSUM.Clear()
                End If
            Catch
            End Try
            IsValid = False
            Return 0
        End If

        If m_ValuesForMOVSUM.Count < 1 Then
            'Has not values so just return
            IsValid = False
            Return 0
        End If

        Try
            'Make sure local last time is older than latest value time
            Dim m As Integer = 0
            Dim RemoveFromIndex As Integer = -1
            Dim ThresholdTime As Date = localLastTime.AddSeconds(-TimeFrame)
            Dim TempCount As Integer = m_ValuesForMOVSUM.Count
            Dim TempDate As Date = m_TimesForMOVSUM(m_TimesForMOVSUM.Count - 1)
            If localLastTime < TempDate Then
                If localLastTime < Date.UtcNow.AddSeconds(-TimeFrame) Or TempDate < Date.UtcNow.AddSeconds(-TimeFrame) Then
                Else
                    localLastTime = TempDate.AddSeconds(0.001)
                End If
            End If
            'Find Oldest Time
            If m_TimesForMOVSUM.Count > 1 Then
                For m = 1 To TempCount - 1
                    If CDate(m_TimesForMOVSUM(m)) >= ThresholdTime Then
                        Exit For
                    End If
                    RemoveFromIndex = m - 1
                Next
                'Remove Any Old Timers
                If RemoveFromIndex > -1 Then
                    m_ValuesForMOVSUM.RemoveRange(0, RemoveFromIndex + 1)
                    m_TimesForMOVSUM.RemoveRange(0, RemoveFromIndex + 1)
                End If
            End If

            'Determine The Count
            TempCount = m_ValuesForMOVSUM.Count
            If TempCount > 0 Then
                IsValid = True
                ' Starting from Double.MaxValue means the first value always replaces it, so a
                ' lone sample returns itself.
                Dim NewValue As Double = Double.MaxValue

                For m = 0 To TempCount - 1
                    If CDbl(m_ValuesForMOVSUM(m)) < NewValue Then
                        NewValue = CDbl(m_ValuesForMOVSUM(m))
                    End If
                Next

                Return NewValue
            Else
                IsValid = False
                Return 0
            End If

        Catch
            IsValid = False
            Return 0
        End Try

    End Function

    Friend Function GetCount() As Integer
        Return m_ValuesForMOVSUM.Count
    End Function

    ''' <summary>
    ''' Mirrors GetMovMin, scanning for the largest value left after the same trimming.
    ''' </summary>
    Friend Function GetMovMax(ByVal localLastTime As Date, ByRef IsValid As Boolean) As Double


        If TimeFrame <= 0 Then
            Try
                If m_ValuesForMOVSUM.Count > 1 Then
                    m_ValuesForMOVSUM.Clear()
                    m_TimesForMOVSUM.Clear()
                End If
            Catch
            End Try
            IsValid = False
            Return 0
        End If

        If m_ValuesForMOVSUM.Count < 1 Then
            'Has not values so just return
            IsValid = False
            Return 0
        End If

        Try

            'Make sure local last time is older than latest value time
            Dim m As Integer = 0
            Dim RemoveFromIndex As Integer = -1
            Dim ThresholdTime As Date = localLastTime.AddSeconds(-TimeFrame)
            Dim TempCount As Integer = m_ValuesForMOVSUM.Count
            Dim TempDate As Date = m_TimesForMOVSUM(m_TimesForMOVSUM.Count - 1)
            If localLastTime < TempDate Then
                If localLastTime < Date.UtcNow.AddSeconds(-TimeFrame) Or TempDate < Date.UtcNow.AddSeconds(-TimeFrame) Then
                Else
                    localLastTime = TempDate.AddSeconds(0.001)
                End If
            End If

            'Find Oldest Time
            If m_TimesForMOVSUM.Count > 1 Then
                For m = 1 To TempCount - 1
                    If CDate(m_TimesForMOVSUM(m)) >= ThresholdTime Then
                        Exit For
                    End If
                    RemoveFromIndex = m - 1
                Next
                'Remove Any Old Timers
                If RemoveFromIndex > -1 Then
                    m_ValuesForMOVSUM.RemoveRange(0, RemoveFromIndex + 1)
                    m_TimesForMOVSUM.RemoveRange(0, RemoveFromIndex + 1)
                End If
            End If

            'Determine The Count
            TempCount = m_ValuesForMOVSUM.Count
            If TempCount > 0 Then
                IsValid = True
                ' Double.MinValue is the most negative finite double, so an all-negative window
                ' still yields its true maximum.
                Dim NewValue As Double = Double.MinValue

                For m = 0 To TempCount - 1
                    If CDbl(m_ValuesForMOVSUM(m)) > NewValue Then
                        NewValue = CDbl(m_ValuesForMOVSUM(m))
                    End If
                Next

                Return NewValue
            Else
                IsValid = False
                Return 0
            End If

        Catch
            IsValid = False
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Values 0 to 2 select which suffix the constructor puts on CalcVariable.
    ''' </summary>
    Public Enum MOVTypes
        Sum = 0
        Min = 1
        Max = 2
    End Enum

End Class
