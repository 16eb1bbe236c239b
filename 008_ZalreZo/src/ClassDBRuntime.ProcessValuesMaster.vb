' Takes one batch of tag readings from a scanner and turns it into queued log records for one
' logging group. It then hands the queue to ProcessDataChangeValues and drives once-per-day
' logging. Each reading is normalised first: timestamp kind, array flattening, Boolean to 1/0 and
' column-type conversion. For DataChangeNarrow and Merlin groups a reading is kept only when it
' differs from the last stored value in m_DataChangeTagValuesHashtable. Other logging types queue
' only selected tags and fill gaps left by offline nodes, using m_PrevValues and
' m_OfflineNodesTags. m_DataChangeQueue, m_FirstTimeInDataQueue and m_LoggingActivePrevious carry
' state from one call to the next.
Imports System.Text

Partial Public Class ClassDBRuntime

    ''' <summary>
    ''' forceSeviceTimeInData only matters outside the DataChangeNarrow and Merlin branch, where it
    ''' admits every row to the queuing block. The method keeps running when values is Nothing:
    ''' readings already waiting in m_DataChangeQueue are still flushed and the time-of-day check
    ''' still runs.
    ''' </summary>
    Friend Sub ProcessValuesMaster(ByVal localServiceTime As Date, ByVal values() As Object, forceSeviceTimeInData As Boolean)
        'This procedure is called from a Scanner Class with values to put in the logging...
        '     localServiceTime = the time that the service returned values from the driver
        '     values =  an array of values in the order TagName, Value, Quality, TimeStamp, OPC Quality
        If m_ConvertTimestampsToUTC Then
            If localServiceTime.Kind = DateTimeKind.Local Then
                localServiceTime = localServiceTime.ToUniversalTime
            End If
        ElseIf m_ConvertTimestampsToLocalTime Then
            If localServiceTime.Kind = DateTimeKind.Utc Then
                localServiceTime = localServiceTime.ToLocalTime
            End If
        End If
        ' m_LastProcessDataLoggingStep is overwritten with a numbered checkpoint at each stage, so
        ' the number left in it after a stall or exception shows which stage of this method ran
        ' last; keep the numbers distinct when adding stages.
        FENREVELDataLog.m_LastProcessDataLoggingStep = 250900
        ' Work is done when logging is active, when items are kept on scan while disabled, or for
        ' a Continuous or ContinuousNarrow group that has been started at least once; otherwise
        ' the Else branch at the end flushes or discards the queue. Any exception lands in the
        ' outer Catch, which reports error 23 and sets a flag for the recovery message.
        Try
            'Check to see if data logging needs to be selected
            If m_LoggingActive Or m_KeepItemsOnScanWhenDisabled Or (m_RuntimeHasBeenStartAtLeastOnce = True And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then
                'Check the flag to display all of the tags for the logging group
                If m_NeedsRefreshAllLogData Then
                    FENREVELDataLog.m_LastProcessDataLoggingStep = 250901
                    ' The request flag is consumed here and turned into RefreshAllLogDataNeeded
                    ' plus a cause marker, so one request produces one refresh even though this
                    ' method runs on every scan.
                    m_NeedsRefreshAllLogData = False
                    RefreshAllLogDataNeeded = True
                    RefreshAllLogCause05 = True
                End If
                ' m_PreviousDBConnActive gates the reset, so the two connection flags are cleared
                ' only on the first call after database logging is switched off, not on every
                ' scan.
                If Not m_LogToDB Then
                    FENREVELDataLog.m_LastProcessDataLoggingStep = 250902
                    If m_PreviousDBConnActive Then
                        m_PreviousDBConnActive = False
                        m_DBConnParametersSent = False
                    End If
                End If
                ' A non-zero m_RefreshLogCount counts scans since a refresh was requested, and it
                ' is advanced before the readings are processed. Starting from 1 it becomes 2,
                ' then 3, then 4 on the third call; that call resets it to 0, empties
                ' m_MerlinTagAddedWithoutRefresh and requests a full refresh. While the count is
                ' non-zero, tags in that set are skipped in the data-change loop. On the resetting
                ' call the count is already 0, so every tag is processed.
                If m_RefreshLogCount > 0 Then
                    FENREVELDataLog.m_LastProcessDataLoggingStep = 250903
                    m_RefreshLogCount += 1
                    If m_RefreshLogCount > 3 Then
                        m_RefreshLogCount = 0
                        ' The set is locked on its own here, but in the data-change branch it is
                        ' locked together with m_DataChangeTagValuesHashtable, with the hashtable
                        ' lock taken first. Taking both in that same order anywhere else avoids a
                        ' deadlock between the two locks.
                        SyncLock m_MerlinTagAddedWithoutRefresh
                            m_MerlinTagAddedWithoutRefresh.Clear()
                        End SyncLock
                        FENREVELDataLog.m_LastProcessDataLoggingStep = 250904
                        RefreshAllLogDataNeeded = True
                        RefreshAllLogCause06 = True
                    End If
                End If
                ' Readings arrive flat, five elements per tag. A Nothing array skips straight to
                ' the queue flush and the time-of-day check.
                If values IsNot Nothing Then
                    FENREVELDataLog.m_LastProcessDataLoggingStep = 250905
                    Dim valuesRowCount As Integer
                    Dim rowIndex As Integer
                    Dim tagName As String
                    Dim value As Object
                    Dim quality As Boolean
                    Dim tempTimeStamp As Date
                    Dim opc_Quality As Short
                    Dim OKToUpdateDataChange As Boolean = False
                    Dim oldDataChangeTagValue As ClassClientTagData
                    Dim oneOrMoreDataChangeValuesToUpdate As Boolean
                    'Check the data logging type
                    FENREVELDataLog.m_LastProcessDataLoggingStep = 250906
                    ' DataChangeNarrow and Merlin groups keep a current value per tag and queue
                    ' only changes. Every other logging type takes the Else branch, which queues
                    ' readings for selected tags without comparing them with earlier values.
                    If m_LoggingType = LoggingTypeTypes.DataChangeNarrow Or m_LoggingType = LoggingTypeTypes.Merlin Then
                        'Process the Values Array for the ValuesArray for Data Change Narrow
                        FENREVELDataLog.m_LastProcessDataLoggingStep = 250907

                        FENREVELDataLog.m_LastProcessDataLoggingStep = 250908
                        ' Both locks are held for the whole batch, so the stored values and the
                        ' without-refresh set cannot change between a tag's membership test and
                        ' its update.
                        SyncLock m_DataChangeTagValuesHashtable
                            FENREVELDataLog.m_LastProcessDataLoggingStep = 250909
                            SyncLock m_MerlinTagAddedWithoutRefresh

                                ' Dividing the element count by 5 gives the row count: for
                                ' example, 15 elements make 3 rows, and row r uses elements r*5 to
                                ' r*5+4 (name, value, quality, timestamp, OPC quality).
                                valuesRowCount = values.GetLength(0) / 5
                                If valuesRowCount > 0 Then
                                    Dim bLogTransaction As Boolean = False
                                    Dim sb As StringBuilder
                                    ' The StringBuilder exists only when transaction logging is
                                    ' enabled for this group. The flush after the loop is guarded
                                    ' by bLogTransaction, so sb is never read while it is Nothing.
                                    If FENREVELLogs.m_LogTransactionsDataLog Then
                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            sb = New StringBuilder
                                            bLogTransaction = True
                                        End If
                                    End If
                                    FENREVELDataLog.m_LastProcessDataLoggingStep = 250910
                                    For rowIndex = 0 To valuesRowCount - 1
                                        ' The change flag is reset for each row, so each reading
                                        ' is judged on its own and queued at most once.
                                        oneOrMoreDataChangeValuesToUpdate = False
                                        tagName = CType(values(rowIndex * 5), String)
                                        ' In this branch the query-string tag only feeds
                                        ' m_QueryStringToUse and then falls through, so the same
                                        ' tag is still logged if it is also in
                                        ' m_DataChangeTagsHashTable. Unlike the other branch,
                                        ' m_UseTagValueForQueryString must also be set.
                                        If tagName = m_TagForQueryString And m_UseTagValueForQueryString Then
                                            quality = CType(values(rowIndex * 5 + 2), Boolean)
                                            tempTimeStamp = CType(values(rowIndex * 5 + 3), Date)
                                            If m_ConvertTimestampsToUTC Then
                                                If tempTimeStamp.Kind = DateTimeKind.Local Then
                                                    tempTimeStamp = tempTimeStamp.ToUniversalTime
                                                End If
                                            ElseIf m_ConvertTimestampsToLocalTime Then
                                                If tempTimeStamp.Kind = DateTimeKind.Utc Then
                                                    tempTimeStamp = tempTimeStamp.ToLocalTime
                                                End If
                                            End If
                                            If quality Then
                                                value = values(rowIndex * 5 + 1)
                                            Else
                                                value = Nothing
                                            End If
                                            'Lines changed 6/24/2015 to fix use string for value instead of tag value issue
                                            opc_Quality = CType(values(rowIndex * 5 + 4), Short)
                                            ' A bad reading, or a value that cannot be converted
                                            ' to String, leaves the placeholder "?????" in
                                            ' m_QueryStringToUse rather than keeping the previous
                                            ' query string.
                                            If quality Then
                                                Try
                                                    m_QueryStringToUse = CType(value, String)
                                                Catch ex As Exception
                                                    m_QueryStringToUse = "?????"
                                                End Try
                                            Else
                                                m_QueryStringToUse = "?????"
                                            End If
                                            'End lines changed 6/24/2015 to fix use string for value instead of tag value issue
                                        End If
                                        ' m_DataChangeTagsHashTable maps each tag of the group to
                                        ' its column name. Tags absent from it are ignored
                                        ' entirely in this branch.
                                        If m_DataChangeTagsHashTable.ContainsKey(tagName) Then 'Only save the tags that are in the Logging Group TagList
                                            ' While a refresh count is running, tags in
                                            ' m_MerlinTagAddedWithoutRefresh are held back, so
                                            ' nothing is stored or queued for them until the count
                                            ' resets.
                                            If m_RefreshLogCount > 0 Then
                                                If m_MerlinTagAddedWithoutRefresh.ContainsKey(tagName) Then
                                                    OKToUpdateDataChange = False
                                                Else
                                                    OKToUpdateDataChange = True
                                                End If
                                            Else
                                                OKToUpdateDataChange = True
                                            End If
                                            If OKToUpdateDataChange Then
                                                ' Quality, timestamp and OPC quality are read again
                                                ' here because the query-string block above reads
                                                ' them for only one tag.
                                                quality = CType(values(rowIndex * 5 + 2), Boolean)
                                                tempTimeStamp = CType(values(rowIndex * 5 + 3), Date)
                                                opc_Quality = CType(values(rowIndex * 5 + 4), Short)
                                                If m_ConvertTimestampsToUTC Then
                                                    If tempTimeStamp.Kind = DateTimeKind.Local Then
                                                        tempTimeStamp = tempTimeStamp.ToUniversalTime
                                                    End If
                                                ElseIf m_ConvertTimestampsToLocalTime Then
                                                    If tempTimeStamp.Kind = DateTimeKind.Utc Then
                                                        tempTimeStamp = tempTimeStamp.ToLocalTime
                                                    End If
                                                End If
                                                If quality Then
                                                    ' String-typed columns (StringData, NChar, Varchar,
                                                    ' NVarchar) get the value as text: trimmed for
                                                    ' DataChangeNarrow, arrays flattened, and StringData
                                                    ' truncated to its column length. Any exception in
                                                    ' this chain sets value to Nothing while quality
                                                    ' stays True, so the row is still compared and
                                                    ' possibly queued with a null value.
                                                    If m_DataChangeValueDataType = DataTypeTypes.StringData OrElse m_DataChangeValueDataType = DataTypeTypes.NChar OrElse m_DataChangeValueDataType = DataTypeTypes.Varchar OrElse m_DataChangeValueDataType = DataTypeTypes.NVarchar Then
                                                        Try
                                                            value = values(rowIndex * 5 + 1)
                                                            If Not value Is Nothing Then
                                                                ' For DataChangeNarrow the value becomes a trimmed
                                                                ' String here. The array check that follows
                                                                ' therefore sees a String and records the tag in
                                                                ' m_TagsNotArray, so array flattening in this branch
                                                                ' applies to Merlin groups. A failed ToString is
                                                                ' ignored and the raw value continues.
                                                                If m_LoggingType = LoggingTypeTypes.DataChangeNarrow Then
                                                                    'This line was added for MSSQL
                                                                    Try
                                                                        value = value.ToString().Trim()
                                                                    Catch ex As Exception

                                                                    End Try
                                                                End If
                                                                ' m_TagsNotArray remembers tags whose first non-null
                                                                ' good value was not an array, so the type test is
                                                                ' skipped on later scans. Once a tag is listed, a
                                                                ' later array value for it is passed on unflattened.
                                                                If Not m_TagsNotArray.ContainsKey(tagName) Then
                                                                    ' Arrays are turned into one string. String elements
                                                                    ' are joined with nothing between them ({"AB","C"}
                                                                    ' gives "ABC"), and Byte elements are written as
                                                                    ' decimal numbers, also with no separator ({1,23}
                                                                    ' gives "123"). Double, Single, Boolean and Integer
                                                                    ' elements are separated by single spaces ({1.5,2}
                                                                    ' gives "1.5 2"). Array types not listed here stay
                                                                    ' as arrays.
                                                                    If value.GetType.IsArray Then 'Handled on 1/16/2018
                                                                        If value.GetType Is GetType(String()) Then
                                                                            Dim nameArray As String() = DirectCast(value, String())
                                                                            Dim TempSB As New StringBuilder
                                                                            For Each thing As String In nameArray
                                                                                TempSB.Append(thing)
                                                                            Next
                                                                            value = TempSB.ToString
                                                                        ElseIf value.GetType Is GetType(Byte()) Then
                                                                            Dim nameArray As Byte() = DirectCast(value, Byte())
                                                                            Dim TempSB As New StringBuilder
                                                                            For Each thing As Byte In nameArray
                                                                                TempSB.Append(thing)
                                                                            Next
                                                                            value = TempSB.ToString
                                                                        ElseIf value.GetType Is GetType(Double()) Then
                                                                            Dim tempArray As Double() = DirectCast(value, Double())
                                                                            Dim arraySB As New StringBuilder
                                                                            ' firstElement is False only before the first
                                                                            ' element, so a space goes between elements and
                                                                            ' never in front of the first.
                                                                            Dim firstElement As Boolean = False
                                                                            For Each thing As Double In tempArray
                                                                                If firstElement Then arraySB.Append(" ")
                                                                                firstElement = True
                                                                                arraySB.Append(thing.ToString())
                                                                            Next
                                                                            value = arraySB.ToString
                                                                        ElseIf value.GetType Is GetType(Single()) Then
                                                                            Dim tempArray As Single() = DirectCast(value, Single())
                                                                            Dim arraySB As New StringBuilder
                                                                            Dim firstElement As Boolean = False
                                                                            For Each thing As Single In tempArray
                                                                                If firstElement Then arraySB.Append(" ")
                                                                                firstElement = True
                                                                                arraySB.Append(thing.ToString())
                                                                            Next
                                                                            value = arraySB.ToString
                                                                        ElseIf value.GetType Is GetType(Boolean()) Then
                                                                            Dim tempArray As Boolean() = DirectCast(value, Boolean())
                                                                            Dim arraySB As New StringBuilder
                                                                            Dim firstElement As Boolean = False
                                                                            For Each thing As Boolean In tempArray
                                                                                If firstElement Then arraySB.Append(" ")
                                                                                firstElement = True
                                                                                ' Boolean array elements follow m_LogBooleanTrueAs1
                                                                                ' just like scalar Booleans: {True,False} gives "1
                                                                                ' 0" when it is set and "True False" when it is not.
                                                                                If m_LogBooleanTrueAs1 Then
                                                                                    If thing Then
                                                                                        arraySB.Append("1")
                                                                                    Else
                                                                                        arraySB.Append("0")
                                                                                    End If
                                                                                Else
                                                                                    arraySB.Append(thing.ToString)
                                                                                End If
                                                                            Next
                                                                            value = arraySB.ToString
                                                                        ElseIf value.GetType Is GetType(Integer()) Then
                                                                            Dim tempArray As Integer() = DirectCast(value, Integer())
                                                                            Dim arraySB As New StringBuilder
                                                                            Dim firstElement As Boolean = False
                                                                            For Each thing As Integer In tempArray
                                                                                If firstElement Then arraySB.Append(" ")
                                                                                firstElement = True
                                                                                arraySB.Append(thing.ToString())
                                                                            Next
                                                                            value = arraySB.ToString
                                                                        End If
                                                                    Else
                                                                        m_TagsNotArray.Add(tagName, tagName)
                                                                    End If
                                                                End If
                                                            End If
                                                            ' Only StringData is limited to
                                                            ' m_DataChangeValueTextLength; for example, with a
                                                            ' length of 50 a 60-character value keeps its first
                                                            ' 50 characters. Every too-long value logs error 22,
                                                            ' and the message text is stored once as a key in
                                                            ' m_SystemErrorProcess22List. A later value for the
                                                            ' same tag that fits then logs a single OK message
                                                            ' and removes the key.
                                                            If m_DataChangeValueDataType = DataTypeTypes.StringData Then
                                                                'Truncate the string if its too logn
                                                                Dim tempValueString As String = CType(value, String)
                                                                If tempValueString.Length > m_DataChangeValueTextLength Then
                                                                    value = tempValueString.Substring(0, m_DataChangeValueTextLength)
                                                                    Dim msgError05 As String = "ClassDBRuntime: ProcessValuesMaster: Value of String is too long: Logging Group: " & m_Name & " TagName: " & tagName
                                                                    FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 022", 22, msgError05, False, True, msgError05, New StackFrame(0, True))
                                                                    If Not m_SystemErrorProcess22List.ContainsKey(msgError05) Then
                                                                        m_SystemErrorProcess22List.Add(msgError05, True)
                                                                    End If
                                                                Else
                                                                    ' The lookup key is built from the same text as the
                                                                    ' error message, so it matches exactly. A tag that
                                                                    ' never overflowed finds no key and logs nothing,
                                                                    ' and the list-count test skips string building when
                                                                    ' nothing is pending.
                                                                    If m_SystemErrorProcess22List.Count > 0 Then
                                                                        Dim msgError05 As String = "ClassDBRuntime: ProcessValuesMaster: Value of String is too long: Logging Group: " & m_Name & " TagName: " & tagName
                                                                        If m_SystemErrorProcess22List.ContainsKey(msgError05) Then
                                                                            m_SystemErrorProcess22List.Remove(msgError05)
                                                                            FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 022", 22, "ClassDBRuntime: ProcessValuesMaster: Value of String is OK: Logging Group: " & m_Name & " TagName: " & tagName, False, True, msgError05)
                                                                        End If
                                                                    End If
                                                                    value = tempValueString
                                                                End If
                                                            Else
                                                                ' NChar, Varchar and NVarchar values are not
                                                                ' truncated, but a pending error-22 entry for the
                                                                ' tag is still cleared with an OK message.
                                                                If m_SystemErrorProcess22List.Count > 0 Then
                                                                    Dim msgError05 As String = "ClassDBRuntime: ProcessValuesMaster: Value of String is too long: Logging Group: " & m_Name & " TagName: " & tagName
                                                                    If m_SystemErrorProcess22List.ContainsKey(msgError05) Then
                                                                        m_SystemErrorProcess22List.Remove(msgError05)
                                                                        FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 022", 22, "ClassDBRuntime: ProcessValuesMaster: Value of String is OK: Logging Group: " & m_Name & " TagName: " & tagName, False, True, msgError05)
                                                                    End If
                                                                End If
                                                            End If
                                                        Catch ex As System.Exception
                                                            value = Nothing
                                                        End Try
                                                    Else
                                                        ' For non-string columns in a DataChangeNarrow
                                                        ' group, the raw value is converted to the column's
                                                        ' data type with Convert; for example, Double 12.7
                                                        ' into an IntegerData column becomes 13. A failed
                                                        ' conversion is ignored and the raw value is kept,
                                                        ' and types not listed in the Select keep the raw
                                                        ' value too.
                                                        value = values(rowIndex * 5 + 1)
                                                        If m_LoggingType = LoggingTypeTypes.DataChangeNarrow Then
                                                            Try
                                                                Select Case m_DataChangeValueDataType
                                                                    Case DataTypeTypes.BooleanData
                                                                        value = Convert.ToBoolean(value)
                                                                    Case DataTypeTypes.DoubleFloatData
                                                                        value = Convert.ToDouble(value)
                                                                    Case DataTypeTypes.IntegerData
                                                                        value = Convert.ToInt32(value)
                                                                    Case DataTypeTypes.LongInteger
                                                                        value = Convert.ToInt64(value)
                                                                    Case DataTypeTypes.SByteInteger
                                                                        value = Convert.ToSByte(value)
                                                                    Case DataTypeTypes.ShortInteger
                                                                        value = Convert.ToInt16(value)
                                                                    Case DataTypeTypes.SingleFloatData
                                                                        value = Convert.ToSingle(value)
                                                                End Select
                                                            Catch ex As Exception

                                                            End Try
                                                        End If
                                                        ' With m_LogBooleanTrueAs1, a scalar Boolean becomes
                                                        ' 1 or 0 after the type conversion above, so a
                                                        ' BooleanData column also ends up with an integer.
                                                        ' m_triggerConvertedToInt is cleared whenever the
                                                        ' option is off and left unchanged for non-Boolean
                                                        ' values.
                                                        If m_LogBooleanTrueAs1 Then
                                                            ' True becomes 1
                                                            ' False Becomes 0
                                                            If Not value Is Nothing Then
                                                                If value.GetType Is GetType(Boolean) Then
                                                                    If m_LoggingType = LoggingTypeTypes.EventDriven OrElse m_LoggingType = LoggingTypeTypes.EventDrivenNarrow Then
                                                                        If m_TagForEventDrivenLogging = tagName Then
                                                                            m_triggerConvertedToInt = True
                                                                        End If
                                                                    End If
                                                                    If CType(value, Boolean) Then
                                                                        value = 1
                                                                    Else
                                                                        value = 0
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            m_triggerConvertedToInt = False
                                                        End If
                                                    End If
                                                Else
                                                    ' A bad-quality reading always carries a null value,
                                                    ' whatever the driver sent.
                                                    value = Nothing
                                                End If
                                                opc_Quality = CType(values(rowIndex * 5 + 4), Short)
                                                Try
                                                    ' Records in this branch carry the column name from
                                                    ' m_DataChangeTagsHashTable rather than the tag
                                                    ' name. A failure here or anywhere in the comparison
                                                    ' falls to the empty Catch at the end, which drops
                                                    ' the reading for this scan without logging
                                                    ' anything.
                                                    Dim columnName As String = CType(m_DataChangeTagsHashTable(tagName), String)
                                                    Dim dataChangeTagValue As New ClassClientTagData(columnName, value, quality, tempTimeStamp, opc_Quality)
                                                    'Updated Added a value or Quality changged Lines starting here on 06/25/2013
                                                    If quality = True Or Not m_DisableLoggingNullValues Then
                                                        If m_DataChangeTagValuesHashtable.ContainsKey(tagName) Then
                                                            oldDataChangeTagValue = CType(m_DataChangeTagValuesHashtable(tagName), ClassClientTagData)
                                                            ' A quality change in either direction replaces the
                                                            ' stored value and queues the reading, without
                                                            ' looking at the value or the deadband.
                                                            If oldDataChangeTagValue.Quality <> quality Then 'If the Quality changes from Bad to Good add it to the log
                                                                If quality = True Or Not m_DisableLoggingNullValues Then
                                                                    m_DataChangeTagValuesHashtable(tagName) = dataChangeTagValue
                                                                    oneOrMoreDataChangeValuesToUpdate = True
                                                                End If
                                                            Else
                                                                'If value ia changed update it
                                                                If m_LogToCSV = True OrElse m_UpdateWithQueryString = False OrElse m_LoggingType = LoggingTypeTypes.ContinuousNarrow OrElse m_LoggingType = LoggingTypeTypes.DataChangeNarrow OrElse Not m_InsertOnlyTagsHashtable.ContainsKey(tagName) Then
                                                                    'If m_DataChangeDeadband is greater than 0 then use it to write out the values that have changed more than the deadband
                                                                    If m_DataChangeDeadband > 0 Then
                                                                        If quality = True Then
                                                                            'Write out value only when it is outside the
                                                                            Try
                                                                                If value.GetType Is GetType(Double) Or value.GetType Is GetType(Single) Then
                                                                                    If CType(oldDataChangeTagValue.Value, Double) + m_DataChangeDeadband <= CType(value, Double) Or CType(oldDataChangeTagValue.Value, Double) - m_DataChangeDeadband >= CType(value, Double) Then
                                                                                        m_DataChangeTagValuesHashtable(tagName) = dataChangeTagValue
                                                                                        oneOrMoreDataChangeValuesToUpdate = True
                                                                                    End If
                                                                                Else
                                                                                    If CType(oldDataChangeTagValue.Value, String) <> CType(value, String) Then
                                                                                        m_DataChangeTagValuesHashtable(tagName) = dataChangeTagValue
                                                                                        Dim dontLogThisRowDeadband As Boolean = False
                                                                                        If m_DisableNewTimeStampCheck AndAlso m_LoggingType = LoggingTypeTypes.DataChangeRow = True Then
                                                                                            Try
                                                                                                If value.GetType Is GetType(Date) Then dontLogThisRowDeadband = True
                                                                                            Catch ex As Exception

                                                                                            End Try
                                                                                        End If
                                                                                        If Not dontLogThisRowDeadband Then oneOrMoreDataChangeValuesToUpdate = True
                                                                                    End If
                                                                                End If
                                                                            Catch
                                                                                m_DataChangeTagValuesHashtable(tagName) = dataChangeTagValue
                                                                                oneOrMoreDataChangeValuesToUpdate = True
                                                                            End Try
                                                                        End If
                                                                    Else
                                                                        ' The expression reads as (stored TimeStamp = new
                                                                        ' TimeStamp) = False, so it is True when the
                                                                        ' timestamps differ. With the timestamp check
                                                                        ' enabled, a new timestamp alone is enough to store
                                                                        ' and queue the reading, even if the value is
                                                                        ' unchanged.
                                                                        If (oldDataChangeTagValue.TimeStamp = tempTimeStamp = False) And (Not m_DisableNewTimeStampCheck) Then
                                                                            If quality = True Or Not m_DisableLoggingNullValues Then
                                                                                m_DataChangeTagValuesHashtable(tagName) = dataChangeTagValue
                                                                                oneOrMoreDataChangeValuesToUpdate = True
                                                                            End If
                                                                        Else
                                                                            ' Reaching here means the timestamp is unchanged or
                                                                            ' the timestamp check is disabled. Only a good
                                                                            ' reading with a different value is stored and
                                                                            ' queued; a bad reading here is dropped.
                                                                            If quality Then
                                                                                ' The change test uses the String form of both
                                                                                ' values, so Double 1 and Integer 1 both become "1"
                                                                                ' and count as equal. If the comparison throws, the
                                                                                ' reading is treated as changed and queued.
                                                                                Try
                                                                                If CType(oldDataChangeTagValue.Value, String) <> CType(value, String) Then
                                                                                    'If a value changes and the quality is equal to true add it
                                                                                    m_DataChangeTagValuesHashtable(tagName) = dataChangeTagValue
                                                                                    Dim dontLogThisRow As Boolean = False
                                                                                    If m_DisableNewTimeStampCheck AndAlso m_LoggingType = LoggingTypeTypes.DataChangeRow = True Then
                                                                                        Try
                                                                                            If value.GetType Is GetType(Date) Then dontLogThisRow = True
                                                                                        Catch ex As Exception

                                                                                        End Try
                                                                                    End If
                                                                                    If Not dontLogThisRow Then oneOrMoreDataChangeValuesToUpdate = True
                                                                                End If
                                                                                Catch
                                                                                    m_DataChangeTagValuesHashtable(tagName) = dataChangeTagValue
                                                                                    oneOrMoreDataChangeValuesToUpdate = True
                                                                                End Try
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            ' A tag without a stored entry is added and queued.
                                                            ' The exception is a DataChangeNarrow group with
                                                            ' m_DisableLoggingInitialValuesOnActive set, where
                                                            ' the first value is only stored as the comparison
                                                            ' base and later changes are queued.
                                                            m_DataChangeTagValuesHashtable.Add(tagName, dataChangeTagValue)
                                                            'Lines below Added 06/27/2009 to keep record from be logged 
                                                            If Not m_DisableLoggingInitialValuesOnActive OrElse Not (m_LoggingType = LoggingTypeTypes.DataChangeNarrow) Then
                                                                oneOrMoreDataChangeValuesToUpdate = True
                                                            End If
                                                        End If
                                                        ' m_FirstTimeInDataQueue is set only when the queue
                                                        ' is empty, so it keeps the service time of the
                                                        ' oldest pending reading until the queue is empty
                                                        ' again.
                                                        If oneOrMoreDataChangeValuesToUpdate Then
                                                            If m_DataChangeQueue.Count < 1 Then
                                                                m_FirstTimeInDataQueue = localServiceTime
                                                            End If
                                                            m_DataChangeQueue.Enqueue(dataChangeTagValue)
                                                        End If
                                                    End If
                                                Catch
                                                End Try
                                            End If
                                        End If
                                    Next
                                    If bLogTransaction Then
                                        If sb.Length > 0 Then
                                            FENREVELLogs.LogCustomString(m_Name, sb.ToString)
                                        End If
                                    End If
                                End If
                            End SyncLock
                        End SyncLock
                        FENREVELDataLog.m_LastProcessDataLoggingStep = 250911
                    Else
                        'check if the values should be loged to the database even though not supported in this logging type.
                        FENREVELDataLog.m_LastProcessDataLoggingStep = 250912
                        ' Outside data-change logging only selected rows are used: the
                        ' query-string tag and the rows picked by the test further down. Every
                        ' selected reading that is good, or bad with null logging allowed, is
                        ' queued.
                        oneOrMoreDataChangeValuesToUpdate = False
                        'Process the Values Array for the ValuesArray for all other logging types
                        valuesRowCount = values.GetLength(0) / 5
                        If valuesRowCount > 0 Then
                            Dim sb As StringBuilder
                            ' sb is always created in this branch because timestamp-correction
                            ' notes and per-row details may be appended before the single flush
                            ' after the loop.
                            sb = New StringBuilder
                            FENREVELDataLog.m_LastProcessDataLoggingStep = 250913
                            For rowIndex = 0 To valuesRowCount - 1
                                tagName = CType(values(rowIndex * 5), String)
                                ' The query-string tag is queued under its own name like any
                                ' selected reading, and Continue For then skips the general block
                                ' so it is not queued twice. Its value is not copied to
                                ' m_QueryStringToUse here.
                                If tagName = m_TagForQueryString Then
                                    quality = CType(values(rowIndex * 5 + 2), Boolean)
                                    tempTimeStamp = CType(values(rowIndex * 5 + 3), Date)
                                    If m_ConvertTimestampsToUTC Then
                                        If tempTimeStamp.Kind = DateTimeKind.Local Then
                                            tempTimeStamp = tempTimeStamp.ToUniversalTime
                                        End If
                                    ElseIf m_ConvertTimestampsToLocalTime Then
                                        If tempTimeStamp.Kind = DateTimeKind.Utc Then
                                            tempTimeStamp = tempTimeStamp.ToLocalTime
                                        End If
                                    End If
                                    If quality Then
                                        value = values(rowIndex * 5 + 1)
                                    Else
                                        value = Nothing
                                    End If
                                    'Lines changed 6/24/2015 to fix use string for value instead of tag value issue
                                    opc_Quality = CType(values(rowIndex * 5 + 4), Short)
                                    ' When the group has no local tags, an OPC quality of 8 marks
                                    ' the tag in m_OfflineNodesTags and drops the reading. The gap
                                    ' is filled in by the offline handling below when a later
                                    ' selected reading arrives.
                                    If Not m_OneOrMoreLocalTags AndAlso opc_Quality = 8 Then
                                        If Not m_OfflineNodesTags.ContainsKey(tagName) Then
                                            m_OfflineNodesTags.Add(tagName, tagName)
                                        End If
                                        Continue For
                                    Else
                                        If quality OrElse Not m_DisableLoggingNullValues Then
                                            Dim dataChangeTagValue As New ClassClientTagData(tagName, value, quality, tempTimeStamp, opc_Quality)
                                            If m_DataChangeQueue.Count < 1 Then
                                                m_FirstTimeInDataQueue = localServiceTime
                                            End If
                                            ' m_PrevValues keeps the last queued reading for each
                                            ' tag; the offline-gap handling below queues it again.
                                            If m_PrevValues.ContainsKey(tagName) = True Then
                                                m_PrevValues(tagName) = dataChangeTagValue
                                            Else
                                                m_PrevValues.Add(tagName, dataChangeTagValue)
                                            End If
                                            m_DataChangeQueue.Enqueue(dataChangeTagValue)
                                            'OK to Enque
                                        End If
                                    End If
                                    'End lines changed 6/24/2015 to fix use string for value instead of tag value issue
                                    Continue For
                                End If
                                ' forceSeviceTimeInData sends every other row through this block;
                                ' otherwise only the listed kinds of tag do.
                                If forceSeviceTimeInData OrElse m_EventDrivenTagIndexes.ContainsKey(tagName) OrElse tagName = m_TagForEventDrivenLogging OrElse tagName = m_TagForQueryString OrElse tagName.EndsWith("ServiceTimeUpdate") Then
                                    ' Only rows passing this test reach the queue. The rest are
                                    ' dropped without touching m_PrevValues, m_LastTimeStamp or
                                    ' the offline set.
                                    quality = CType(values(rowIndex * 5 + 2), Boolean)
                                    tempTimeStamp = CType(values(rowIndex * 5 + 3), Date)
                                    If m_ConvertTimestampsToUTC Then
                                        If tempTimeStamp.Kind = DateTimeKind.Local Then
                                            tempTimeStamp = tempTimeStamp.ToUniversalTime
                                        End If
                                    ElseIf m_ConvertTimestampsToLocalTime Then
                                        If tempTimeStamp.Kind = DateTimeKind.Utc Then
                                            tempTimeStamp = tempTimeStamp.ToLocalTime
                                        End If
                                    End If
                                    opc_Quality = CType(values(rowIndex * 5 + 4), Short)
                                    'This code block removes records with times that get added while the device was not connected to the server.
                                    'Then when the server comes online the data needs to be placed in the log data change at the time the service lost connectivity cause=0 until the connectivity is
                                    ' reestablished.
                                    If Not m_OneOrMoreLocalTags Then
                                        If opc_Quality = 8 Then
                                            If Not m_OfflineNodesTags.ContainsKey(tagName) Then
                                                m_OfflineNodesTags.Add(tagName, tagName)
                                            End If
                                            Continue For
                                        ElseIf m_OfflineNodesTags.Count > 0 Then
                                            'Here you need to enque values to fix the DB Table over time.
                                            If m_LastTimeStampSet Then
                                                'if the server is down more than 10 seconds break data gap between server timestamp and current timestamp.
                                                'Check the time between tempTimeStamp and m_LastTimeStamp
                                                If m_LastTimeStamp.AddSeconds(10) < tempTimeStamp Then
                                                    ' Example: last timestamp T, one tag offline, next
                                                    ' good row at T+30 s. Since T+10 s is before T+30 s,
                                                    ' a null is queued for the tag at T and another at
                                                    ' T+30 s. If the tag has a previous value, that
                                                    ' value is then queued with time T+30 s, so the log
                                                    ' shows a null gap between two good values. With a
                                                    ' gap of 10 s or less nothing is queued and the set
                                                    ' is kept, so the test repeats on later rows.
                                                    If Not m_DisableLoggingNullValues Then
                                                        Dim offilePTags As New List(Of String)
                                                        For Each tag As String In m_OfflineNodesTags.Keys
                                                            Dim dataChangeTagValue As New ClassClientTagData(tag, Nothing, False, m_LastTimeStamp, 0)
                                                            ' When a gap record starts an empty queue,
                                                            ' m_FirstTimeInDataQueue takes m_LastTimeStamp
                                                            ' rather than the service time, so the pending batch
                                                            ' is dated from the start of the gap.
                                                            If m_DataChangeQueue.Count < 1 Then m_FirstTimeInDataQueue = m_LastTimeStamp
                                                            m_DataChangeQueue.Enqueue(dataChangeTagValue)
                                                            dataChangeTagValue = New ClassClientTagData(tag, Nothing, False, tempTimeStamp, 0)
                                                            m_DataChangeQueue.Enqueue(dataChangeTagValue)
                                                            offilePTags.Add(tag)
                                                            If m_PrevValues.ContainsKey(tag) Then
                                                                'First enque Null value just after last Good Value then Good value at this time just before the new good value...
                                                                Dim oldClient As ClassClientTagData = CType(m_PrevValues(tag), ClassClientTagData)
                                                                ' The previous good value is queued again with the
                                                                ' new timestamp, closing the gap just before the
                                                                ' fresh reading.
                                                                oldClient.TimeStamp = tempTimeStamp
                                                                m_DataChangeQueue.Enqueue(oldClient)
                                                            End If
                                                        Next
                                                    End If
                                                    ' Once the gap is long enough, the offline set is
                                                    ' emptied whether or not nulls were queued. With
                                                    ' m_DisableLoggingNullValues set, the offline period
                                                    ' therefore leaves no records.
                                                    m_OfflineNodesTags.Clear()
                                                End If
                                            End If
                                        End If
                                        If m_LastTimeStamp < tempTimeStamp Then
                                            m_LastTimeStamp = tempTimeStamp
                                            m_LastTimeStampSet = True
                                        End If
                                    End If
                                    ' Good readings get part of the normalisation used in the
                                    ' data-change branch: arrays are flattened to text unless the
                                    ' tag is already in m_TagsNotArray, and Booleans become 1 or 0
                                    ' when m_LogBooleanTrueAs1 is set. There is no trimming,
                                    ' truncation or column-type conversion here.
                                    If quality Then
                                        value = values(rowIndex * 5 + 1)
                                        If value IsNot Nothing AndAlso Not m_TagsNotArray.ContainsKey(tagName) Then
                                            If value.GetType.IsArray Then 'Handled on 1/16/2018
                                                If value.GetType Is GetType(String()) Then
                                                    Dim nameArray As String() = DirectCast(value, String())
                                                    Dim TempSB As New StringBuilder
                                                    For Each thing As String In nameArray
                                                        TempSB.Append(thing)
                                                    Next
                                                    value = TempSB.ToString
                                                ElseIf value.GetType Is GetType(Byte()) Then
                                                    Dim nameArray As Byte() = DirectCast(value, Byte())
                                                    Dim TempSB As New StringBuilder
                                                    For Each thing As Byte In nameArray
                                                        TempSB.Append(thing)
                                                    Next
                                                    value = TempSB.ToString
                                                ElseIf value.GetType Is GetType(Double()) Then
                                                    Dim tempArray As Double() = DirectCast(value, Double())
                                                    Dim arraySB As New StringBuilder
                                                    Dim firstElement As Boolean = False
                                                    For Each thing As Double In tempArray
                                                        If firstElement Then arraySB.Append(" ")
                                                        firstElement = True
                                                        arraySB.Append(thing.ToString())
                                                    Next
                                                    value = arraySB.ToString
                                                ElseIf value.GetType Is GetType(Single()) Then
                                                    Dim tempArray As Single() = DirectCast(value, Single())
                                                    Dim arraySB As New StringBuilder
                                                    Dim firstElement As Boolean = False
                                                    For Each thing As Single In tempArray
                                                        If firstElement Then arraySB.Append(" ")
                                                        firstElement = True
                                                        arraySB.Append(thing.ToString())
                                                    Next
                                                    value = arraySB.ToString
                                                ElseIf value.GetType Is GetType(Boolean()) Then
                                                    Dim tempArray As Boolean() = DirectCast(value, Boolean())
                                                    Dim arraySB As New StringBuilder
                                                    Dim firstElement As Boolean = False
                                                    For Each thing As Boolean In tempArray
                                                        If firstElement Then arraySB.Append(" ")
                                                        firstElement = True
                                                        If m_LogBooleanTrueAs1 Then
                                                            If thing Then
                                                                arraySB.Append("1")
                                                            Else
                                                                arraySB.Append("0")
                                                            End If
                                                        Else
                                                            arraySB.Append(thing.ToString)
                                                        End If
                                                    Next
                                                    value = arraySB.ToString
                                                ElseIf value.GetType Is GetType(Integer()) Then
                                                    Dim tempArray As Integer() = DirectCast(value, Integer())
                                                    Dim arraySB As New StringBuilder
                                                    Dim firstElement As Boolean = False
                                                    For Each thing As Integer In tempArray
                                                        If firstElement Then arraySB.Append(" ")
                                                        firstElement = True
                                                        arraySB.Append(thing.ToString())
                                                    Next
                                                    value = arraySB.ToString
                                                End If
                                            Else
                                                m_TagsNotArray.Add(tagName, tagName)
                                            End If
                                        End If
                                        ' For EventDriven and EventDrivenNarrow groups,
                                        ' m_triggerConvertedToInt records that the trigger tag's
                                        ' Boolean was turned into 1 or 0. It is cleared whenever
                                        ' m_LogBooleanTrueAs1 is off.
                                        If m_LogBooleanTrueAs1 Then
                                            ' True becomes 1
                                            ' False Becomes 0
                                            If Not value Is Nothing Then
                                                If value.GetType Is GetType(Boolean) Then
                                                    If m_LoggingType = LoggingTypeTypes.EventDriven OrElse m_LoggingType = LoggingTypeTypes.EventDrivenNarrow Then
                                                        If m_TagForEventDrivenLogging = tagName Then
                                                            m_triggerConvertedToInt = True
                                                        End If
                                                    End If
                                                    If CType(value, Boolean) Then
                                                        value = 1
                                                    Else
                                                        value = 0
                                                    End If
                                                End If
                                            End If
                                        Else
                                            m_triggerConvertedToInt = False
                                        End If
                                    Else
                                        ' Bad readings carry Nothing as their value.
                                        value = Nothing
                                    End If
                                    ' For a ContinuousNarrow group with a known last record time,
                                    ' timestamps are forced into order. A reading at or before
                                    ' m_LastTimeOfRecord that is also older than the service time
                                    ' moves one tick after it: last 10:00:00.000, reading
                                    ' 09:59:59.900 and service 10:00:01 give 10:00:00.0000001. A
                                    ' later reading more than one minute past the service time
                                    ' takes the service time: service 10:00:00 and reading
                                    ' 10:01:30 give 10:00:00.
                                    If m_LoggingType = LoggingTypeTypes.ContinuousNarrow AndAlso m_LastTimeOfRecordSet
                                        'Problem is occuring because of invalid value so set to last set time
                                        If tempTimeStamp <= m_LastTimeOfRecord Then
                                            If tempTimeStamp < localServiceTime Then
                                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                        sb.AppendLine("*** TimeStamp was less than Last Time Of Record")
                                                        sb.Append(" Tag: ")
                                                        sb.AppendLine(tagName)
                                                        sb.Append(" TimeStamp: ")
                                                        sb.AppendLine(tempTimeStamp.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                                        sb.Append(" Last Time: ")
                                                        sb.AppendLine(m_LastTimeOfRecord.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                                        sb.Append(" Service  : ")
                                                        sb.AppendLine(localServiceTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                                        sb.Append(" Quality: ")
                                                        sb.AppendLine(quality.ToString)
                                                        sb.Append(" Value: ")
                                                        If value Is Nothing Then
                                                            sb.AppendLine("null")
                                                        Else
                                                            Try
                                                                sb.AppendLine(value.ToString)
                                                            Catch
                                                                sb.AppendLine("Could not be converted to a string")
                                                            End Try
                                                        End If
                                                        sb.Append(" Set to ")
                                                        ' The notes print milliseconds only, so the one-tick
                                                        ' shift does not show in the logged "Set to" time.
                                                        sb.AppendLine(m_LastTimeOfRecord.AddTicks(1).ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                                    End If
                                                End If
                                                tempTimeStamp = m_LastTimeOfRecord.AddTicks(1)
                                            End If
                                        Else
                                            If tempTimeStamp > localServiceTime.AddMinutes(1) Then
                                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                        sb.AppendLine("*** TimeStamp was greater than 1 minute more than service time")
                                                        sb.Append(" Tag: ")
                                                        sb.AppendLine(tagName)
                                                        sb.Append(" TimeStamp: ")
                                                        sb.AppendLine(tempTimeStamp.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                                        sb.Append(" Service  : ")
                                                        sb.AppendLine(localServiceTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                                        sb.Append(" Quality: ")
                                                        sb.AppendLine(quality.ToString)
                                                        sb.Append(" Value: ")
                                                        If value Is Nothing Then
                                                            sb.AppendLine("null")
                                                        Else
                                                            Try
                                                                sb.AppendLine(value.ToString)
                                                            Catch
                                                                sb.AppendLine("Could not be converted to a string")
                                                            End Try
                                                        End If
                                                        sb.AppendLine(" Forced to Service Time to correct")
                                                    End If
                                                End If
                                                tempTimeStamp = localServiceTime
                                            End If
                                        End If
                                    End If
                                    ' Each selected row except ServiceTimeUpdate rows goes to the
                                    ' transaction log with its final timestamp and value. The
                                    ' header line is added only while sb is still empty, so it is
                                    ' left out if a timestamp-correction note was written first.
                                    If FENREVELLogs.m_LogTransactionsDataLog Then
                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            If Not tagName.EndsWith("ServiceTimeUpdate") Then
                                                If sb.Length < 1 Then
                                                    sb.AppendLine("Tags and Values to be processed:")
                                                End If
                                                sb.Append("Tag: ")
                                                sb.AppendLine(tagName)
                                                sb.Append("TimeStamp: ")
                                                sb.AppendLine(tempTimeStamp.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                                sb.Append("Quality: ")
                                                sb.AppendLine(quality.ToString)
                                                sb.Append("OPC Quality: ")
                                                sb.AppendLine(opc_Quality.ToString)
                                                sb.Append("Value: ")
                                                If value Is Nothing Then
                                                    sb.AppendLine("null")
                                                Else
                                                    Try
                                                        sb.AppendLine(value.ToString)
                                                    Catch
                                                        sb.AppendLine("Could not be converted to a string")
                                                    End Try
                                                End If
                                            End If
                                        End If
                                    End If
                                    opc_Quality = CType(values(rowIndex * 5 + 4), Short)
                                    ' The queued reading uses the timestamp after any correction
                                    ' above, and it is also saved in m_PrevValues for the
                                    ' offline-gap handling.
                                    If quality OrElse Not m_DisableLoggingNullValues Then
                                        If m_DataChangeQueue.Count < 1 Then
                                            m_FirstTimeInDataQueue = localServiceTime
                                        End If
                                        Dim dataChangeTagValue As New ClassClientTagData(tagName, value, quality, tempTimeStamp, opc_Quality)
                                        If m_PrevValues.ContainsKey(tagName) = True Then
                                            m_PrevValues(tagName) = dataChangeTagValue
                                        Else
                                            m_PrevValues.Add(tagName, dataChangeTagValue)
                                        End If
                                        m_DataChangeQueue.Enqueue(dataChangeTagValue)
                                        'OK to Enque
                                    End If
                                End If
                            Next
                            ' All notes collected for this batch go out in one LogCustomString
                            ' call, and only when something was written.
                            If FENREVELLogs.m_LogTransactionsDataLog Then
                                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                    If sb.Length > 0 Then
                                        FENREVELLogs.LogCustomString(m_Name, sb.ToString)
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' This flush runs after either branch, and even when values was Nothing, so
                ' readings left in the queue from earlier calls are passed on again.
                ' m_WriteDataImmediately and the oldest pending service time go with the call.
                If m_DataChangeQueue.Count > 0 Then
                    FENREVELDataLog.m_LastProcessDataLoggingStep = 250914
                    ProcessDataChangeValues(m_WriteDataImmediately, False, m_FirstTimeInDataQueue)
                End If
                If m_LoggingActive Then
                    ' SpecificTimeOfDay logging writes once per day. nowTime follows the
                    ' conversion flags; with neither flag set, TimeStampIsUTC picks UTC or local
                    ' time.
                    If m_LoggingType = LoggingTypeTypes.SpecificTimeOfDay Then
                        FENREVELDataLog.m_LastProcessDataLoggingStep = 250915
                        Dim nowTime As DateTime
                        If m_ConvertTimestampsToUTC Then
                            nowTime = DateTime.UtcNow()
                        ElseIf m_ConvertTimestampsToLocalTime Then
                            nowTime = DateTime.Now
                        Else
                            If TimeStampIsUTC Then
                                nowTime = DateTime.UtcNow()
                            Else
                                nowTime = DateTime.Now
                            End If
                        End If
                        Dim LogNow As Boolean = False
                        ' checkTime is today's date plus m_TimeOfDayToLogData, and the window runs
                        ' from five minutes before it to five minutes after it. The first call
                        ' inside the window arms logging and stores checkTime in
                        ' m_TimeOfDayToCheck. m_LastDayLocked holds the day of month, so the
                        ' window arms only once per day.
                        Dim checkTime As DateTime = nowTime.Date.Add(m_TimeOfDayToLogData)
                        If nowTime > checkTime.AddMinutes(-5) And nowTime < checkTime.AddMinutes(5) Then
                            If m_TimeOfDayReadyToLog = False Then
                                If m_LastDayLocked <> nowTime.Day Then
                                    m_TimeOfDayToCheck = checkTime
                                    m_TimeOfDayReadyToLog = True
                                    If FENREVELLogs.m_LogTransactionsDataLog Then
                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessValuesMaster: Set m_TimeOfDayReadyToLog m_TimeOfDayToCheck: " & m_TimeOfDayToCheck.ToString("MM/dd/yyyy HH:mm:ss.fff"))

                                        End If
                                    End If
                                    m_LastDayLocked = nowTime.Day
                                End If
                            End If
                        End If
                        ' Once armed, the first call after m_TimeOfDayToCheck and within five
                        ' minutes of it logs, unless m_LastDayLogged already holds that day.
                        ' Example with 06:00: armed at 05:56, logged on the first call after
                        ' 06:00, and not logged again that day even though the window stays open
                        ' until 06:05.
                        If (m_TimeOfDayReadyToLog = True) Then
                            If nowTime > m_TimeOfDayToCheck Then
                                If nowTime.AddMinutes(-5) < m_TimeOfDayToCheck Then
                                    If m_LastDayLogged <> m_TimeOfDayToCheck.Day Then
                                        If FENREVELLogs.m_LogTransactionsDataLog Then
                                            If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                                FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessValuesMaster: LogNow with checkTime at current day")
                                            End If
                                        End If
                                        LogNow = True
                                    End If
                                End If
                            End If
                            ' Leaving the window on either side disarms logging, so a time missed
                            ' by more than five minutes is not logged late.
                            If nowTime < checkTime.AddMinutes(-5) Then
                                If FENREVELLogs.m_LogTransactionsDataLog Then
                                    If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                        FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessValuesMaster: Set m_TimeOfDayReadyToLog to False on -5")
                                    End If
                                End If
                                m_TimeOfDayReadyToLog = False
                            Else
                                If nowTime > checkTime.AddMinutes(5) Then
                                    If FENREVELLogs.m_LogTransactionsDataLog Then
                                        If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                            FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessValuesMaster: Set m_TimeOfDayReadyToLog to False on 5")
                                        End If
                                    End If
                                    m_TimeOfDayReadyToLog = False
                                End If
                            End If
                        End If
                        If LogNow Then
                            m_TimeOfDayReadyToLog = False
                            If FENREVELLogs.m_LogTransactionsDataLog Then
                                If FENREVELLogs.m_LogTransactionsDataLog_Group = "" OrElse FENREVELLogs.m_LogTransactionsDataLog_Group = m_Name Then
                                    FENREVELLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessValuesMaster: Log at SpecificTimeOfDay" _
                                        & " currentTime: " & nowTime.ToString("MM/dd/yyyy HH:mm:ss.fff") _
                                        & " m_TimeOfDayToCheck: " & m_TimeOfDayToCheck.ToString("MM/dd/yyyy HH:mm:ss.fff") _
                                        & " checkTime: " & checkTime.ToString("MM/dd/yyyy HH:mm:ss.fff") _
                                        & " m_LastDayLogged: " & m_LastDayLogged.ToString() _
                                        & " m_TimeOfDayToCheck.Day: " & m_TimeOfDayToCheck.Day.ToString())

                                End If
                            End If
                            ' ProcessDataChangeValues gets both flags True and the scheduled time
                            ' rather than the current time. m_LastDayLogged then blocks a second
                            ' log for the same day of month.
                            ProcessDataChangeValues(True, True, m_TimeOfDayToCheck)
                            m_LastDayLogged = m_TimeOfDayToCheck.Day
                        End If
                    End If
                Else
                    ' Clearing m_LastTimeOfRecordSet turns off the ContinuousNarrow timestamp
                    ' ordering until it is set again.
                    m_LastTimeOfRecordSet = False
                End If
            Else
                ' When nothing is to be logged, the queue is flushed once with the first flag
                ' forced True. This happens only on the call right after logging or keep-on-scan
                ' was active, as tracked by m_LoggingActivePrevious.
                If m_LoggingActivePrevious AndAlso m_DataChangeQueue.Count > 0 Then
                    FENREVELDataLog.m_LastProcessDataLoggingStep = 250916
                    ProcessDataChangeValues(True, False, m_FirstTimeInDataQueue)
                End If
                If m_PreviousDBConnActive Then
                    m_PreviousDBConnActive = False
                    m_DBConnParametersSent = False
                End If
                m_LastTimeOfRecordSet = False
                FENREVELDataLog.m_LastProcessDataLoggingStep = 250919
                ' Continuous and ContinuousNarrow groups keep their queued readings while
                ' inactive. Every other type drops them by replacing the queue with a new empty
                ' one.
                If m_LoggingType <> LoggingTypeTypes.Continuous AndAlso m_LoggingType <> LoggingTypeTypes.ContinuousNarrow Then
                    m_DataChangeQueue = New Concurrent.ConcurrentQueue(Of Object)
                End If
            End If
            ' Saved for the next call, so the inactive branch can tell when it is the first call
            ' since logging or keep-on-scan ended.
            m_LoggingActivePrevious = (m_LoggingActive Or m_KeepItemsOnScanWhenDisabled)
            ' Error 23 is reported by the Catch below, which sets m_SystemErrorProcess23. The next
            ' call that gets through without an exception logs one Main OK message and clears the
            ' flag.
            If m_SystemErrorProcess23 Then
                m_SystemErrorProcess23 = False
                FENREVELLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 023", 23, "ClassDBRuntime: ProcessValuesMaster: Main OK", False, False, "")
            End If
            FENREVELDataLog.m_LastProcessDataLoggingStep = 250920

        Catch ex As Exception
            ' Any exception abandons the rest of the batch. Readings already queued stay in
            ' m_DataChangeQueue for a later call, and m_LoggingActivePrevious keeps its old value.
            FENREVELLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 023", 23, "ClassDBRuntime: ProcessValuesMaster: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess23 = True
        End Try
    End Sub
End Class
