' Answers yes/no questions about a tag by checking its Value and then six optional alarm limits
' (HighHigh, High, Low, LowLow, Digital, ROC) in that fixed order, and lists the trend parameters
' those same objects expose. The predicate methods stop at the first object that reports the
' feature and skip any limit that is Nothing. NumberOfTrendParameters and
' GetTrendPointParameterNames walk the same objects under the same rules, so the count from the
' first equals the length of the array from the second, and a change to one must be mirrored in
' the other. Exceptions are logged when m_LogErrors is set and end as False, 0 or an empty array.
' The System.Runtime.Serialization import supplies ISerializable for the class's Implements
' clause.
Imports System.Runtime.Serialization

Partial Class ClassTag
    Implements ISerializable

    ''' <summary>
    ''' Reports whether the Value or any present limit is a MOVSUM calculation; the first True ends
    ''' the search.
    ''' </summary>
    Friend Function IsMOVSUMCalc() As Boolean
        Try
            ' Value is not checked for Nothing here, unlike the limits below, so any exception it
            ' raises goes straight to the Catch.
            If Value.IsMOVSUMCalc Then Return True
            ' Each limit is optional: the outer If skips a limit that is Nothing, so only limits
            ' that exist can make the result True.
            If HighHighAlarmLimit IsNot Nothing Then If HighHighAlarmLimit.IsMOVSUMCalc Then Return True
            If HighAlarmLimit IsNot Nothing Then If HighAlarmLimit.IsMOVSUMCalc Then Return True
            If LowAlarmLimit IsNot Nothing Then If LowAlarmLimit.IsMOVSUMCalc Then Return True
            If LowLowAlarmLimit IsNot Nothing Then If LowLowAlarmLimit.IsMOVSUMCalc Then Return True
            If DigitalAlarmLimit IsNot Nothing Then If DigitalAlarmLimit.IsMOVSUMCalc Then Return True
            If ROCAlarmLimit IsNot Nothing Then If ROCAlarmLimit.IsMOVSUMCalc Then Return True
            Return False
        Catch ex As Exception
            ' No Return follows the logging, so the function ends with Boolean's default value,
            ' False, and a caller cannot tell an error from a genuine False.
            If m_LogErrors Then LogError("ClassTag: IsMOVSUMCalc: Exception: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' True when the Value or any present limit has either a daily time-range disable or a
    ''' date-range disable set.
    ''' </summary>
    Friend Function HasAlarmDisable() As Boolean
        Try

            ' Or, unlike OrElse, evaluates both flags even when the first is already True; the
            ' result is the same, but both properties are always read.
            If Value.DailyTimeRangeDisable Or Value.DateRangeDisable Then Return True
            If HighHighAlarmLimit IsNot Nothing Then If HighHighAlarmLimit.DailyTimeRangeDisable Or HighHighAlarmLimit.DateRangeDisable Then Return True
            If HighAlarmLimit IsNot Nothing Then If HighAlarmLimit.DailyTimeRangeDisable Or HighAlarmLimit.DateRangeDisable Then Return True
            If LowAlarmLimit IsNot Nothing Then If LowAlarmLimit.DailyTimeRangeDisable Or LowAlarmLimit.DateRangeDisable Then Return True
            If LowLowAlarmLimit IsNot Nothing Then If LowLowAlarmLimit.DailyTimeRangeDisable Or LowLowAlarmLimit.DateRangeDisable Then Return True
            If DigitalAlarmLimit IsNot Nothing Then If DigitalAlarmLimit.DailyTimeRangeDisable Or DigitalAlarmLimit.DateRangeDisable Then Return True
            If ROCAlarmLimit IsNot Nothing Then If ROCAlarmLimit.DailyTimeRangeDisable Or ROCAlarmLimit.DateRangeDisable Then Return True
            Return False

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassTag: HasAlarmDisable: Exception: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' True if any of the seven objects has time-on and count tracking enabled; the same flag adds
    ''' nine entries per trending object in the two trend methods below.
    ''' </summary>
    Friend Function HasATimeOnAndCountEnabled() As Boolean
        Try

            If Value.TimeOnAndCountEnable Then Return True
            If HighHighAlarmLimit IsNot Nothing Then If HighHighAlarmLimit.TimeOnAndCountEnable Then Return True
            If HighAlarmLimit IsNot Nothing Then If HighAlarmLimit.TimeOnAndCountEnable Then Return True
            If LowAlarmLimit IsNot Nothing Then If LowAlarmLimit.TimeOnAndCountEnable Then Return True
            If LowLowAlarmLimit IsNot Nothing Then If LowLowAlarmLimit.TimeOnAndCountEnable Then Return True
            If DigitalAlarmLimit IsNot Nothing Then If DigitalAlarmLimit.TimeOnAndCountEnable Then Return True
            If ROCAlarmLimit IsNot Nothing Then If ROCAlarmLimit.TimeOnAndCountEnable Then Return True
            Return False

        Catch ex As Exception
            ' As in IsMOVSUMCalc, the result after logging is the default False.
            If m_LogErrors Then LogError("ClassTag: HasATimeOnAndCountEnabled: Exception: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Same first-match scan over the Value and present limits, this time for a date/time data
    ''' source.
    ''' </summary>
    Friend Function HasDateTimeDataSource() As Boolean
        Try

            If Value.HasDateTimeDataSource Then Return True
            If HighHighAlarmLimit IsNot Nothing Then If HighHighAlarmLimit.HasDateTimeDataSource Then Return True
            If HighAlarmLimit IsNot Nothing Then If HighAlarmLimit.HasDateTimeDataSource Then Return True
            If LowAlarmLimit IsNot Nothing Then If LowAlarmLimit.HasDateTimeDataSource Then Return True
            If LowLowAlarmLimit IsNot Nothing Then If LowLowAlarmLimit.HasDateTimeDataSource Then Return True
            If DigitalAlarmLimit IsNot Nothing Then If DigitalAlarmLimit.HasDateTimeDataSource Then Return True
            If ROCAlarmLimit IsNot Nothing Then If ROCAlarmLimit.HasDateTimeDataSource Then Return True
            Return False

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassTag: HasDateTimeDataSource: Main Exception: " & ex.Message)
            ' The explicit Return False gives the same result that the three methods above reach
            ' by falling through.
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Same first-match scan for a system data source.
    ''' </summary>
    Friend Function HasSystemDataSource() As Boolean
        Try

            If Value.HasSystemDataSource Then Return True
            If HighHighAlarmLimit IsNot Nothing Then If HighHighAlarmLimit.HasSystemDataSource Then Return True
            If HighAlarmLimit IsNot Nothing Then If HighAlarmLimit.HasSystemDataSource Then Return True
            If LowAlarmLimit IsNot Nothing Then If LowAlarmLimit.HasSystemDataSource Then Return True
            If LowLowAlarmLimit IsNot Nothing Then If LowLowAlarmLimit.HasSystemDataSource Then Return True
            If DigitalAlarmLimit IsNot Nothing Then If DigitalAlarmLimit.HasSystemDataSource Then Return True
            If ROCAlarmLimit IsNot Nothing Then If ROCAlarmLimit.HasSystemDataSource Then Return True
            Return False

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassTag: HasSystemDataSource: Main Exception: " & ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Counts the entries GetTrendPointParameterNames would return without building the names. The
    ''' Value contributes 1 and each trending limit 2, and time-on and count tracking adds 9 more
    ''' per trending object. Example: a trending Value with tracking plus a trending HighAlarmLimit
    ''' without tracking gives 1 + 9 + 2 = 12.
    ''' </summary>
    Public Function NumberOfTrendParameters() As Integer
        Try

            Dim Num As Integer = 0
            If Value.IsTrendPoint() Then
                Num += 1
                ' Tracking is counted only for an object that is itself a trend point; the 9
                ' matches the five TimeOn and four Count names listed for each object in
                ' GetTrendPointParameterNames.
                If Value.TimeOnAndCountEnable Then Num += 9
            End If
            If HighHighAlarmLimit IsNot Nothing Then
                If HighHighAlarmLimit.IsTrendPoint() Then
                    ' A trending limit counts 2 because it exposes both the limit value and its
                    ' alarm status.
                    Num += 2
                    If HighHighAlarmLimit.TimeOnAndCountEnable Then Num += 9
                End If
            End If
            If HighAlarmLimit IsNot Nothing Then
                If HighAlarmLimit.IsTrendPoint() Then
                    Num += 2
                    If HighAlarmLimit.TimeOnAndCountEnable Then Num += 9
                End If
            End If
            If LowAlarmLimit IsNot Nothing Then
                If LowAlarmLimit.IsTrendPoint() Then
                    Num += 2
                    If LowAlarmLimit.TimeOnAndCountEnable Then Num += 9
                End If
            End If
            If LowLowAlarmLimit IsNot Nothing Then
                If LowLowAlarmLimit.IsTrendPoint() Then
                    Num += 2
                    If LowLowAlarmLimit.TimeOnAndCountEnable Then Num += 9
                End If
            End If
            If DigitalAlarmLimit IsNot Nothing Then
                If DigitalAlarmLimit.IsTrendPoint() Then
                    Num += 2
                    If DigitalAlarmLimit.TimeOnAndCountEnable Then Num += 9
                End If
            End If
            If ROCAlarmLimit IsNot Nothing Then
                If ROCAlarmLimit.IsTrendPoint() Then
                    Num += 2
                    If ROCAlarmLimit.TimeOnAndCountEnable Then Num += 9
                End If
            End If
            ' With every object trending and tracked the result is 10 for the Value plus 11 for
            ' each of six limits, 76 at most.
            Return Num

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassTag: NumberOfTrendParameters: Main Exception: " & ex.Message)
            ' Returns 0 on error, which matches the empty array GetTrendPointParameterNames
            ' returns in the same situation.
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Builds the ordered trend parameter names: Value first, then the HighHigh, High, Low, LowLow,
    ''' Digital and ROC limits. For each trending limit, its own name comes first, then its
    ''' AlarmStatus name, then, when tracking is on, five TimeOn names followed by four Count names.
    ''' The sequence of checks fixes each name's index in the result, so reordering the blocks
    ''' shifts every later index.
    ''' </summary>
    Public Function GetTrendPointParameterNames() As String()
        Try

            ' Num follows the same increments as NumberOfTrendParameters and ends equal to
            ' Items.Count; the returned array comes from Items alone.
            Dim Num As Integer = 0
            Dim Items As New List(Of String)

            If Value.IsTrendPoint() Then
                ' The Value gets no status entry, which is why it counts 1 rather than the 2 of
                ' each limit.
                Items.Add("Value")
                Num += 1
                If Value.TimeOnAndCountEnable Then
                    Items.Add("ValueTimeOn")
                    Items.Add("ValueTimeOnCurrentDay")
                    Items.Add("ValueTimeOnPeriod1")
                    Items.Add("ValueTimeOnPeriod2")
                    Items.Add("ValueTimeOnTotal")
                    Items.Add("ValueCountCurrentDay")
                    Items.Add("ValueCountPeriod1")
                    Items.Add("ValueCountPeriod2")
                    Items.Add("ValueCountTotal")
                    Num += 9
                End If
            End If
            If HighHighAlarmLimit IsNot Nothing Then
                If HighHighAlarmLimit.IsTrendPoint() Then
                    Items.Add("HighHighAlarmLimit")
                    Num += 1
                    ' The status name puts the limit kind after "AlarmStatus", while the tracking
                    ' names put it between "Alarm" and "TimeOn" or "Count".
                    Items.Add("AlarmStatusHighHigh")
                    Num += 1
                    If HighHighAlarmLimit.TimeOnAndCountEnable Then
                        Items.Add("AlarmHighHighTimeOn")
                        Items.Add("AlarmHighHighTimeOnCurrentDay")
                        Items.Add("AlarmHighHighTimeOnPeriod1")
                        Items.Add("AlarmHighHighTimeOnPeriod2")
                        Items.Add("AlarmHighHighTimeOnTotal")
                        Items.Add("AlarmHighHighCountCurrentDay")
                        Items.Add("AlarmHighHighCountPeriod1")
                        Items.Add("AlarmHighHighCountPeriod2")
                        Items.Add("AlarmHighHighCountTotal")
                        Num += 9
                    End If
                End If
            End If
            If HighAlarmLimit IsNot Nothing Then
                If HighAlarmLimit.IsTrendPoint() Then
                    Items.Add("HighAlarmLimit")
                    Num += 1
                    Items.Add("AlarmStatusHigh")
                    Num += 1
                    If HighAlarmLimit.TimeOnAndCountEnable Then
                        Items.Add("AlarmHighTimeOn")
                        Items.Add("AlarmHighTimeOnCurrentDay")
                        Items.Add("AlarmHighTimeOnPeriod1")
                        Items.Add("AlarmHighTimeOnPeriod2")
                        Items.Add("AlarmHighTimeOnTotal")
                        Items.Add("AlarmHighCountCurrentDay")
                        Items.Add("AlarmHighCountPeriod1")
                        Items.Add("AlarmHighCountPeriod2")
                        Items.Add("AlarmHighCountTotal")
                        Num += 9
                    End If
                End If
            End If
            If LowAlarmLimit IsNot Nothing Then
                If LowAlarmLimit.IsTrendPoint() Then
                    Items.Add("LowAlarmLimit")
                    Num += 1
                    Items.Add("AlarmStatusLow")
                    Num += 1
                    If LowAlarmLimit.TimeOnAndCountEnable Then
                        Items.Add("AlarmLowTimeOn")
                        Items.Add("AlarmLowTimeOnCurrentDay")
                        Items.Add("AlarmLowTimeOnPeriod1")
                        Items.Add("AlarmLowTimeOnPeriod2")
                        Items.Add("AlarmLowTimeOnTotal")
                        Items.Add("AlarmLowCountCurrentDay")
                        Items.Add("AlarmLowCountPeriod1")
                        Items.Add("AlarmLowCountPeriod2")
                        Items.Add("AlarmLowCountTotal")
                        Num += 9
                    End If
                End If
            End If
            If LowLowAlarmLimit IsNot Nothing Then
                If LowLowAlarmLimit.IsTrendPoint() Then
                    Items.Add("LowLowAlarmLimit")
                    Num += 1
                    Items.Add("AlarmStatusLowLow")
                    Num += 1
                    If LowLowAlarmLimit.TimeOnAndCountEnable Then
                        Items.Add("AlarmLowLowTimeOn")
                        Items.Add("AlarmLowLowTimeOnCurrentDay")
                        Items.Add("AlarmLowLowTimeOnPeriod1")
                        Items.Add("AlarmLowLowTimeOnPeriod2")
                        Items.Add("AlarmLowLowTimeOnTotal")
                        Items.Add("AlarmLowLowCountCurrentDay")
                        Items.Add("AlarmLowLowCountPeriod1")
                        Items.Add("AlarmLowLowCountPeriod2")
                        Items.Add("AlarmLowLowCountTotal")
                        Num += 9
                    End If
                End If
            End If
            If DigitalAlarmLimit IsNot Nothing Then
                If DigitalAlarmLimit.IsTrendPoint() Then
                    Items.Add("DigitalAlarmLimit")
                    Num += 1
                    Items.Add("AlarmStatusDigital")
                    Num += 1
                    If DigitalAlarmLimit.TimeOnAndCountEnable Then
                        Items.Add("AlarmDigitalTimeOn")
                        Items.Add("AlarmDigitalTimeOnCurrentDay")
                        Items.Add("AlarmDigitalTimeOnPeriod1")
                        Items.Add("AlarmDigitalTimeOnPeriod2")
                        Items.Add("AlarmDigitalTimeOnTotal")
                        Items.Add("AlarmDigitalCountCurrentDay")
                        Items.Add("AlarmDigitalCountPeriod1")
                        Items.Add("AlarmDigitalCountPeriod2")
                        Items.Add("AlarmDigitalCountTotal")
                        Num += 9
                    End If
                End If
            End If
            ' ROC is checked last, so when it trends its names always end the array.
            If ROCAlarmLimit IsNot Nothing Then
                If ROCAlarmLimit.IsTrendPoint() Then
                    Items.Add("ROCAlarmLimit")
                    Num += 1
                    Items.Add("AlarmStatusROC")
                    Num += 1
                    If ROCAlarmLimit.TimeOnAndCountEnable Then
                        Items.Add("AlarmROCTimeOn")
                        Items.Add("AlarmROCTimeOnCurrentDay")
                        Items.Add("AlarmROCTimeOnPeriod1")
                        Items.Add("AlarmROCTimeOnPeriod2")
                        Items.Add("AlarmROCTimeOnTotal")
                        Items.Add("AlarmROCCountCurrentDay")
                        Items.Add("AlarmROCCountPeriod1")
                        Items.Add("AlarmROCCountPeriod2")
                        Items.Add("AlarmROCCountTotal")
                        Num += 9
                    End If
                End If
            End If
            ' Example: with only DigitalAlarmLimit trending and no tracking, the result is
            ' {"DigitalAlarmLimit", "AlarmStatusDigital"}, length 2, equal to
            ' NumberOfTrendParameters.
            Return Items.ToArray

        Catch ex As Exception
            If m_LogErrors Then LogError("ClassTag: GetTrendPointParameterNames: Main Exception: " & ex.Message)
            ' Any exception discards the names already gathered and returns an empty array rather
            ' than a partial list.
            Return {}
        End Try
    End Function

End Class
