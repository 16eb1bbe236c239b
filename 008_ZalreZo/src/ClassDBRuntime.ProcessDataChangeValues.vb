' Converts the tag value changes queued for one logging group into output records, following one
' of three paths chosen by m_LoggingType. Event-driven, time-of-day and data-change-row groups
' fill the reusable row buffer m_DataToWriteRow and queue finished rows into m_DataToWriteQueue
' for PutQueueIntoWriteArrayAndSend. Continuous and snapshot groups instead patch values into the
' timed record buffer m_DataToWriteArray, move it forward through CarryUpValues and flush it with
' SendLogData. Narrow and Merlin layouts rebuild m_DataToWriteArray with one record per change.
' Last-known tag values are kept in m_DataChangeRowTagValuesHashtable, which is locked for each
' pass over the queue.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading
Imports System.Net.Mail
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports System.Collections.Concurrent

Imports NormeTra.UaBase

Imports OASEngineService.OASTags_New
Imports OASEngineService.OASDataLog.LoggingOptions
Imports BrateRa.OAS_DriverClass
Imports EvviRen.OAS_ControlLogixDriverClass
Imports EvviRen.CIP_Driver.IOI
Imports AutomatedSolutions.ASCommStd.CommStdCommon
Imports AutomatedSolutions.ASCommStd
Imports System.Data.SqlTypes
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports MongoDB.Driver
Imports MongoDB.Bson
Imports MongoDB.Bson.Serialization
Imports Confluent.Kafka
Imports Microsoft.Azure.Devices
Imports Microsoft.Azure.Devices.Shared
Imports Microsoft.Azure.Devices.Client
Imports Microsoft.Azure.Data.SchemaRegistry.ApacheAvro
Imports Azure.Data.SchemaRegistry
Imports Azure.Identity
Imports System.Security.Authentication
Imports MQTTnet
Imports MongoDB.Bson.IO
Imports System.Runtime.InteropServices
Imports OAS_RuntimeServer

Partial Public Class ClassDBRuntime

    ''' <summary>
    ''' Drains the group's change queue once per call and leaves its results in the write queues and
    ''' arrays rather than returning anything. ImmediateWrite is passed to SendLogData for
    ''' continuous buffers and also forces their send whatever the rate. LogTimeOfDay makes a
    ''' SpecificTimeOfDay group write its current row even when nothing is queued. CurrentTime is
    ''' the reference for the staleness check and is passed on to the send routines. Exceptions are
    ''' reported through OASLogs and are not rethrown.
    ''' </summary>
    Private Sub ProcessDataChangeValues(ByVal ImmediateWrite As Boolean, ByVal LogTimeOfDay As Boolean, ByVal CurrentTime As Date)

        'Why is a data change coming in, but the group is really doing more, snapshots or continuous logging?
        'the data change is just used as a trigger

        If (OKToSend = False And m_LogToDB = True) AndAlso Not (m_DBProvider = DBProviderTypes.MSAccess Or m_DBProvider = DBProviderTypes.MSMQ Or m_DBProvider = DBProviderTypes.ODBC) Then
            ' A group that logs to a database returns here while OKToSend is False, so queued
            ' changes stay in m_DataChangeQueue for a later call. MSAccess, MSMQ and ODBC
            ' providers bypass this gate, as does any group with m_LogToDB False.
            Exit Sub
        End If

        ' Any exception not handled by an inner block reaches the catch at the end. That catch
        ' logs error 10 with a stack frame and sets m_SystemErrorProcess10, so the next clean run
        ' logs one matching OK message.
        Try

            ' The group name and a step number are stored in shared OASDataLog fields, and the
            ' step is updated as the method advances. After a hang or fault, the last stored value
            ' shows which stage was reached. The numbers only mark position and carry no other
            ' meaning.
            OASDataLog.m_LastProcessDataChangeValuesName = m_Name
            OASDataLog.m_LastProcessDataChangeValuesStep = 0
            Dim i As Integer
            Dim j As Integer
            Dim n As Integer

            ' Result of trigger-edge evaluation for the current item; it is reset before each good
            ' trigger value is examined.
            Dim TrueFound As Boolean

            Dim Elapsedtime As TimeSpan

            ' k is reused as the loop index by every null check and every row-enqueue loop below,
            ' and by one update-queue loop, so its value carries no meaning between those loops.
            Dim k As Integer = 0

            ' Wide layouts take this branch. DataChangeNarrow and Merlin, which write one record
            ' per change, go to the Else near the end of the method.
            If (m_LoggingType <> LoggingTypeTypes.DataChangeNarrow) And (m_LoggingType <> LoggingTypeTypes.Merlin) Then

                OASDataLog.m_LastProcessDataChangeValuesStep = 1

                ' The count is read once and exactly that many items are dequeued below. Changes
                ' enqueued while this call runs therefore wait for the next call and do not
                ' lengthen the loop.
                Dim NumberOfElements As Integer = m_DataChangeQueue.Count
                Dim Index As ClassColumnsAndRows
                Dim DataTemp As Object
                Dim DataToWrite As ClassClientTagData

                ' Receives one row of LastValuesArray at a time in the continuous path, so
                ' assigning into it changes that stored row in place.
                Dim TempArray As Object()

                Dim temp As Long

                Dim TagsRecordTimeStamp As Date
                Dim TagsRecordName As String
                Dim TagsRecordQuality As Boolean
                Dim TagsRecordValue As Object

                ' Entry from the last-value table that the incoming change is compared against.
                Dim TagsCurrentRecord As ClassClientTagData

                Dim Tagsflag As Boolean

                ' Set for the current DataChangeRow item when its change is significant enough to
                ' become part of a logged row.
                Dim needsToLogDataChangeRowRecord As Boolean = False

                ' Created only for DataChangeRow groups. It holds the names of tags already placed
                ' into the row that is still being assembled in this call. Because it is local,
                ' grouping always starts fresh with each call.
                Dim TagValuesForNewRecord As Dictionary(Of String, Object) = Nothing

                ' In the device-read path this is True when the tag read failed, the reverse of
                ' what the name suggests.
                Dim result As Boolean

                ' Set when the current significant change must close the open row, either because
                ' the same tag changed again or because its timestamp differs from the row's.
                Dim needsToLogDataChangeRowRecord_TagsRecord As Boolean = False

                If (NumberOfElements < 1) And (LogTimeOfDay = False) Then
                    ' With nothing queued, only a time-of-day trigger has work to do, so every
                    ' other call ends here before touching any buffer.
                    Exit Sub
                End If

                'May be able to speed up processing as follows:
                'For data change value only, load the column and row index into the object and avoid the lookup.
                'For logging all values all the time, if the timestamp did not change, can do something different
                'Can query the tag to get the quality if want to know how fresh the data is

                OASDataLog.m_LastProcessDataChangeValuesStep = 2

                ' When the queue is empty but LogTimeOfDay is set, this block is skipped and
                ' control goes straight to the time-of-day write further down.
                If NumberOfElements > 0 Then

                    OASDataLog.m_LastProcessDataChangeValuesStep = 3

                    Try

                        ' Row-based types update slots in m_DataToWriteRow on each change and
                        ' queue whole rows when an event fires or, for DataChangeRow, when a row
                        ' is complete. Every other wide type takes the Else branch, which works on
                        ' time-bucketed records instead.
                        If (m_LoggingType = LoggingTypeTypes.EventDriven) Or (m_LoggingType = LoggingTypeTypes.EventDrivenNarrow) Or (m_LoggingType = LoggingTypeTypes.SpecificTimeOfDay) Or (m_LoggingType = LoggingTypeTypes.DataChangeRow) Then

                            'Okay, only write records if one of the following are true:

                            'The value(s) changed since the record was added to the dictionary
                            'The timestamp has changed.  

                            OASDataLog.m_LastProcessDataChangeValuesStep = 4

                            ' Timestamp of the last significant change placed into the open row.
                            ' The Set flag tells an unset value from a real date, because Nothing
                            ' assigned to a Date gives its minimum value rather than a null.
                            Dim LastDateTime_TagsRecordTimeStamp As Date = Nothing
                            Dim LastDateTime_TagsRecordTimeStampSet As Boolean = False

                            If m_LoggingType = LoggingTypeTypes.DataChangeRow Then
                                TagValuesForNewRecord = New Dictionary(Of String, Object)
                            End If

                            ' Becomes True when a change joins the open row without closing it.
                            ' After the loop this flag causes the row as it then stands to be
                            ' written, so the last group of changes in a call is not left behind.
                            Dim UpdateDateTime_TagRecordTimeStamp As Boolean = False

                            OASDataLog.m_LastProcessDataChangeValuesStep = 5

                            ' Holding this lock for the whole pass keeps any other code that locks
                            ' the same table from reading or changing last-known values while this
                            ' batch is compared and stored.
                            SyncLock m_DataChangeRowTagValuesHashtable

                                OASDataLog.m_LastProcessDataChangeValuesStep = 6

                                ' Each item is a ClassClientTagData with tag name, value, quality
                                ' and timestamp. If TryDequeue finds nothing, obj stays Nothing
                                ' and the member access below throws, which is reported as error
                                ' 9.
                                For i = 0 To NumberOfElements - 1

                                    Dim obj As Object = Nothing
                                    Me.m_DataChangeQueue.TryDequeue(obj)
                                    DataToWrite = obj

                                    ' When a tag is configured to supply the update query string,
                                    ' its latest good value becomes m_QueryStringToUse for every
                                    ' update entry created afterwards. A bad-quality value, or one
                                    ' that cannot be assigned as a string, replaces it with the
                                    ' fixed marker text instead of keeping the previous query.
                                    If m_TagForQueryString = DataToWrite.TagName And m_UseTagValueForQueryString Then
                                        If DataToWrite.Quality = True Then
                                            Try
                                                m_QueryStringToUse = DataToWrite.Value
                                            Catch
                                                m_QueryStringToUse = "?????"
                                            End Try
                                        Else
                                            m_QueryStringToUse = "?????"
                                        End If
                                    End If

                                    ' Only tags listed in m_EventDrivenTagIndexes are compared and
                                    ' placed into the row. Other changes skip that work but can
                                    ' still act as the event trigger further down.
                                    If m_EventDrivenTagIndexes.ContainsKey(DataToWrite.TagName) = True Then
                                        If m_LoggingType = LoggingTypeTypes.DataChangeRow Then

                                            needsToLogDataChangeRowRecord = False

                                            ' The change is copied into locals so the comparisons
                                            ' below read one consistent set of fields.
                                            TagsRecordName = DataToWrite.TagName
                                            TagsRecordQuality = DataToWrite.Quality
                                            TagsRecordTimeStamp = DataToWrite.TimeStamp
                                            TagsRecordValue = DataToWrite.Value

                                            ' For a known tag, the checks run in this order. A
                                            ' quality change always counts. An insert-only tag
                                            ' never counts when not logging to CSV and updating
                                            ' with a query string. A positive deadband decides for
                                            ' good values. Otherwise a new timestamp counts unless
                                            ' the timestamp check is disabled. Last, a different
                                            ' string form of a good value counts. The stored entry
                                            ' is replaced only when the change counts, so later
                                            ' comparisons use the last counted value.
                                            If m_DataChangeRowTagValuesHashtable.ContainsKey(TagsRecordName) Then

                                                TagsCurrentRecord = CType(m_DataChangeRowTagValuesHashtable(TagsRecordName), ClassClientTagData)

                                                ' Going from good to bad or bad to good is always
                                                ' significant. The stored entry is replaced and the
                                                ' row is flagged whatever the value.
                                                If TagsCurrentRecord.Quality <> TagsRecordQuality Then
                                                    'Update the value to the runtime list:
                                                    m_DataChangeRowTagValuesHashtable(TagsRecordName) = DataToWrite
                                                    needsToLogDataChangeRowRecord = True

                                                ElseIf (m_LogToCSV = False) AndAlso (Me.m_UpdateWithQueryString) AndAlso m_InsertOnlyTagsHashtable.ContainsKey(TagsRecordName) Then
                                                    'Nothing to do, everything stays the same

                                                ElseIf m_DataChangeDeadband > 0 Then
                                                    ' With a deadband configured, bad-quality readings
                                                    ' never count here. Timestamp-only changes are also
                                                    ' ignored, because this branch is taken before the
                                                    ' timestamp check is reached.
                                                    If TagsRecordQuality = True Then
                                                        'Check to see if the real value changed beyond the deadband
                                                        Try
                                                            ' For Double or Single values, the change counts
                                                            ' when it reaches the deadband in either direction.
                                                            ' Example: stored 10.0, deadband 0.5; a new 10.5
                                                            ' satisfies 10.0 + 0.5 <= 10.5 and counts. A new
                                                            ' 10.4 fails both tests, so 10.0 stays the reference
                                                            ' and a slow drift is measured from it.
                                                            If TagsRecordValue.GetType Is GetType(Double) Or TagsRecordValue.GetType Is GetType(Single) Then
                                                                If (CType(TagsCurrentRecord.Value, Double) + m_DataChangeDeadband <= CType(TagsRecordValue, Double)) Or
                                                                    (CType(TagsCurrentRecord.Value, Double) - m_DataChangeDeadband >= CType(TagsRecordValue, Double)) Then
                                                                    m_DataChangeRowTagValuesHashtable(TagsRecordName) = DataToWrite
                                                                    needsToLogDataChangeRowRecord = True
                                                                End If
                                                            Else
                                                                ' Values that are not Single or Double ignore the
                                                                ' deadband size and count on any difference in their
                                                                ' string form. Integers and strings therefore behave
                                                                ' as if the deadband were zero.
                                                                If Not (CType(TagsCurrentRecord.Value, String) = CType(TagsRecordValue, String)) Then
                                                                    m_DataChangeRowTagValuesHashtable(TagsRecordName) = DataToWrite

                                                                    ' In DataChangeRow mode with the timestamp check
                                                                    ' disabled, a DateTime value is stored but does not
                                                                    ' flag a row. A tag carrying a time value cannot by
                                                                    ' itself produce a record there.
                                                                    Dim DisableDepbandCheckType As Boolean = False
                                                                    If (Me.m_DisableNewTimeStampCheck = True) AndAlso (m_LoggingType = LoggingTypeTypes.DataChangeRow) Then

                                                                        Try
                                                                            If TagsRecordValue.GetType Is GetType(DateTime) Then
                                                                                DisableDepbandCheckType = True
                                                                            End If
                                                                        Catch ex As Exception

                                                                        End Try
                                                                    End If

                                                                    If DisableDepbandCheckType = False Then
                                                                        needsToLogDataChangeRowRecord = True
                                                                    End If

                                                                End If
                                                            End If
                                                        Catch ex As Exception
                                                            ' If the comparison throws, for example when the new
                                                            ' value is Nothing or the stored one cannot be
                                                            ' converted to Double, the change is treated as
                                                            ' significant so the value is not lost.
                                                            OASDataLog.m_LastProcessDataChangeValuesStep = 7
                                                            m_DataChangeRowTagValuesHashtable(TagsRecordName) = DataToWrite
                                                            needsToLogDataChangeRowRecord = True

                                                        End Try
                                                    End If

                                                ElseIf (CType(TagsCurrentRecord.TimeStamp, Date) <> CType(TagsRecordTimeStamp, Date)) And (m_DisableNewTimeStampCheck = False) Then
                                                    ' Without a deadband, a new source timestamp alone
                                                    ' is enough to count, even with unchanged value and
                                                    ' quality, unless m_DisableNewTimeStampCheck is set.
                                                    m_DataChangeRowTagValuesHashtable(TagsRecordName) = DataToWrite
                                                    needsToLogDataChangeRowRecord = True

                                                ElseIf TagsRecordQuality = True Then
                                                    ' Good values are compared through their string
                                                    ' form, so values of different types that print the
                                                    ' same are treated as equal. Repeated bad-quality
                                                    ' values never count here.
                                                    If Not (CType(TagsCurrentRecord.Value, String) = CType(TagsRecordValue, String)) Then

                                                        m_DataChangeRowTagValuesHashtable(TagsRecordName) = DataToWrite

                                                        ' Same DateTime exemption as in the deadband path:
                                                        ' the value is stored but does not by itself flag a
                                                        ' row.
                                                        Dim DisableDepbandCheckType As Boolean = False
                                                        If (Me.m_DisableNewTimeStampCheck = True) AndAlso (m_LoggingType = LoggingTypeTypes.DataChangeRow) Then

                                                            Try
                                                                If TagsRecordValue.GetType Is GetType(DateTime) Then
                                                                    DisableDepbandCheckType = True
                                                                End If
                                                            Catch ex As Exception

                                                            End Try
                                                        End If

                                                        If DisableDepbandCheckType = False Then
                                                            needsToLogDataChangeRowRecord = True
                                                        End If

                                                    End If

                                                End If

                                            Else
                                                'Add the value to the runtime list:
                                                m_DataChangeRowTagValuesHashtable.Add(TagsRecordName, DataToWrite)
                                                ' The first value seen for a tag always counts,
                                                ' because there is nothing to compare it with. The
                                                ' optional transaction log records the reason.
                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                        OASLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessDataChangeValues Tag: " & TagsRecordName & " adding value to be logged because this is the first occurance of this value")
                                                    End If
                                                End If

                                                needsToLogDataChangeRowRecord = True
                                            End If


                                            ' A counted change now decides whether the open row is
                                            ' finished. Example: tags A and B change at T1 and
                                            ' both join the row. When A changes again at T1, or B
                                            ' changes at T2, the row holding A and B is queued
                                            ' before the new value is placed.
                                            If needsToLogDataChangeRowRecord = True Then
                                                'Okay, now determine if any of the changed values would trigger the need to log a record

                                                needsToLogDataChangeRowRecord_TagsRecord = False

                                                ' A tag already in the open row cannot hold two
                                                ' values, so its second change closes the row.
                                                If TagValuesForNewRecord.ContainsKey(TagsRecordName) = True Then
                                                    needsToLogDataChangeRowRecord_TagsRecord = True
                                                Else

                                                    ' A different timestamp closes the row only if a row
                                                    ' timestamp was recorded. With the timestamp check
                                                    ' disabled no timestamp is recorded, so rows close
                                                    ' only on repeated tags.
                                                    If LastDateTime_TagsRecordTimeStampSet = True Then

                                                        If LastDateTime_TagsRecordTimeStamp <> TagsRecordTimeStamp Then
                                                            needsToLogDataChangeRowRecord_TagsRecord = True
                                                        End If

                                                    End If

                                                End If

                                                ' The open row is closed and the set restarts with
                                                ' just this tag. The row buffer still holds the
                                                ' earlier values, because the new value is placed
                                                ' only after this block, and it is queued if logging
                                                ' is active.
                                                If needsToLogDataChangeRowRecord_TagsRecord = True Then

                                                    TagValuesForNewRecord.Clear()
                                                    LastDateTime_TagsRecordTimeStampSet = False
                                                    TagValuesForNewRecord.Add(TagsRecordName, TagsRecordName)

                                                    ' Records are kept while logging is active, or for
                                                    ' Continuous and ContinuousNarrow groups once
                                                    ' runtime has started at least once. The same
                                                    ' condition guards every place below that queues or
                                                    ' sends data.
                                                    If m_LoggingActive = True Or (m_RuntimeHasBeenStartAtLeastOnce = True And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then

                                                        Dim CanStillLogRecord As Boolean = True

                                                        ' With m_DisableLoggingNullValues set, the whole row
                                                        ' is dropped when any slot is Nothing. That includes
                                                        ' columns not yet received, bad-quality values and
                                                        ' unstamped timestamp slots.
                                                        If m_DisableLoggingNullValues = True Then

                                                            For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                                                If m_DataToWriteRow(k) Is Nothing Then
                                                                    CanStillLogRecord = False
                                                                    Exit For
                                                                End If

                                                            Next

                                                        End If

                                                        If CanStillLogRecord = True Then

                                                            ' Every slot of the flat row, timestamps included,
                                                            ' is appended in order. m_DataToWriteRowCount counts
                                                            ' how many whole rows the queue now holds.
                                                            For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                                                m_DataToWriteQueue.Enqueue(m_DataToWriteRow(k))

                                                            Next
                                                            m_DataToWriteRowCount += 1

                                                            ' m_AtLeaseOneRecordContainsUpdate marks that at
                                                            ' least one queued record was created while updating
                                                            ' with a query string outside stored-procedure
                                                            ' logging.
                                                            If (m_UpdateWithQueryString = True) And (m_StoredProcedureLogging = False) Then
                                                                m_AtLeaseOneRecordContainsUpdate = True
                                                            End If

                                                            ' One ClassUpdateQuery is queued per event row,
                                                            ' keeping m_UpdateQueue in step with the rows just
                                                            ' added. Each entry captures the update flag, the
                                                            ' insert-if-missing option and m_QueryStringToUse as
                                                            ' they are now. Example: two rows per event add two
                                                            ' entries for one record.
                                                            If m_UseUpdateQueue Then

                                                                SyncLock (m_UpdateQueue)
                                                                    For n = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                                                        m_UpdateQueue.Enqueue(New ClassUpdateQuery((Me.m_UpdateWithQueryString = True And m_StoredProcedureLogging = False), m_InsertIfQueryRecordsDoNotExist, Me.m_QueryStringToUse))
                                                                    Next
                                                                End SyncLock
                                                            End If

                                                        End If

                                                    Else
                                                        ' When logging is not active, the closed row is
                                                        ' discarded together with everything pending. The
                                                        ' write array, update queue, update flag, row queue
                                                        ' and row count are all reset, so nothing collected
                                                        ' while inactive is sent later.
                                                        m_DataToWriteArray = New Object(-1) {}
                                                        If m_UseUpdateQueue Then
                                                            SyncLock m_UpdateQueue
                                                                m_UpdateQueue = New ConcurrentQueue(Of Object)
                                                            End SyncLock
                                                        End If
                                                        m_AtLeaseOneRecordContainsUpdate = False

                                                        m_DataToWriteQueue = New ConcurrentQueue(Of Object)
                                                        m_DataToWriteRowCount = 0

                                                    End If

                                                Else
                                                    ' The change joins the open row and marks that an
                                                    ' unwritten row exists, which the code after the
                                                    ' loop writes.
                                                    TagValuesForNewRecord.Add(TagsRecordName, TagsRecordName)

                                                    UpdateDateTime_TagRecordTimeStamp = True

                                                End If

                                                ' The row timestamp follows the latest counted
                                                ' change. With the timestamp check disabled it is
                                                ' left unset, so timestamps never split rows.
                                                If Not (m_DisableNewTimeStampCheck = True) Then

                                                    LastDateTime_TagsRecordTimeStamp = TagsRecordTimeStamp
                                                    LastDateTime_TagsRecordTimeStampSet = True
                                                End If

                                                ' Slot 0 of every event row holds the timestamp, and
                                                ' each row is m_NumberOfEventDrivenColumnsPerEvent +
                                                ' 1 slots wide. Example: with 3 columns and 2 rows,
                                                ' the stamps go to slots 0 and 4.
                                                For j = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                                    m_DataToWriteRow(j * (m_NumberOfEventDrivenColumnsPerEvent + 1)) = DataToWrite.TimeStamp
                                                Next

                                            End If

                                        End If

                                        ' Value placement runs for every row-based type on each
                                        ' change of a listed tag, counted or not. m_DataToWriteRow
                                        ' therefore holds the latest value received, even one that
                                        ' stayed inside the deadband.
                                        Index = m_EventDrivenTagIndexes(DataToWrite.TagName)

                                        ' A tag may feed several cells. Each (row, column) pair
                                        ' maps to slot row * (columns + 1) + column + 1, which
                                        ' skips the timestamp slot. Example: 3 columns, row 1,
                                        ' column 2 gives 1 * 4 + 2 + 1 = 7.
                                        For j = 0 To Index.NumberOfElements - 1

                                            If DataToWrite.Quality = True Then
                                                DataTemp = DataToWrite.Value
                                                ' EventDrivenNarrow coerces values to the group's
                                                ' single configured data type and trims strings. If
                                                ' the conversion throws, the raw value is kept.
                                                If m_LoggingType = LoggingTypeTypes.EventDrivenNarrow Then

                                                    Try

                                                        Select Case m_DataChangeValueDataType

                                                            Case ClassDBRuntime.DataTypeTypes.BooleanData
                                                                DataTemp = Convert.ToBoolean(DataTemp)
                                                            Case ClassDBRuntime.DataTypeTypes.DoubleFloatData
                                                                DataTemp = Convert.ToDouble(DataTemp)
                                                            Case ClassDBRuntime.DataTypeTypes.IntegerData
                                                                DataTemp = Convert.ToInt32(DataTemp)
                                                            Case ClassDBRuntime.DataTypeTypes.LongInteger
                                                                DataTemp = Convert.ToInt64(DataTemp)
                                                            Case ClassDBRuntime.DataTypeTypes.SByteInteger
                                                                DataTemp = Convert.ToSByte(DataTemp)
                                                            Case ClassDBRuntime.DataTypeTypes.ShortInteger
                                                                DataTemp = Convert.ToInt16(DataTemp)
                                                            Case ClassDBRuntime.DataTypeTypes.SingleFloatData
                                                                DataTemp = Convert.ToSingle(DataTemp)
                                                            Case ClassDBRuntime.DataTypeTypes.StringData, ClassDBRuntime.DataTypeTypes.NChar, ClassDBRuntime.DataTypeTypes.Varchar, ClassDBRuntime.DataTypeTypes.NVarchar
                                                                DataTemp = DataTemp.ToString.Trim
                                                        End Select

                                                    Catch ex As Exception

                                                    End Try

                                                End If

                                                m_DataToWriteRow(Index.Rows(j) * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = DataTemp


                                            Else
                                                ' Bad quality leaves Nothing in the cell, which the
                                                ' null-value check treats as missing.
                                                m_DataToWriteRow(Index.Rows(j) * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = Nothing

                                            End If

                                        Next
                                    End If

                                    ' For event-driven groups, only the configured trigger tag
                                    ' decides when a row is queued. Its change is examined whether
                                    ' or not the trigger is also a logged column.
                                    If (m_LoggingType = LoggingTypeTypes.EventDriven) Or (m_LoggingType = LoggingTypeTypes.EventDrivenNarrow) Then
                                        If m_TagForEventDrivenLogging = DataToWrite.TagName Then

                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then

                                                    Try
                                                        If DataToWrite.Quality = True Then
                                                            OASLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " EventTriggerTag Value: " & DataToWrite.Value.ToString())
                                                        Else
                                                            OASLogs.LogCustomString(m_Name, "***** Error " & "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " EventTriggerTag Value is bad")
                                                        End If
                                                    Catch ex As Exception
                                                        OASLogs.LogCustomString(m_Name, "***** Error " & "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " EventTriggerTag Value could not be converted to string")
                                                    End Try

                                                End If
                                            End If

                                            ' A bad-quality trigger value neither fires nor
                                            ' replaces the remembered previous value, so the next
                                            ' good value is compared with the last good one.
                                            If DataToWrite.Quality = True Then

                                                TrueFound = False

                                                Try

                                                    ' The first good trigger value, seen while no
                                                    ' previous value exists and m_PreviouslyOff is
                                                    ' False, is only a baseline. It is stored as a
                                                    ' Boolean when it is Boolean or
                                                    ' m_triggerConvertedToInt is set, otherwise as a
                                                    ' Long. TrueFound is then forced False, so it never
                                                    ' fires. If the Long conversion fails, the next
                                                    ' value is again a baseline.
                                                    If m_PreviousEventDrivenTagValue Is Nothing And m_PreviouslyOff = False Then

                                                        If DataToWrite.Value.GetType Is GetType(Boolean) Or m_triggerConvertedToInt = True Then
                                                            TrueFound = Convert.ToBoolean(DataToWrite.Value)
                                                            m_PreviousEventDrivenTagValue = TrueFound
                                                        Else
                                                            Try
                                                                temp = Convert.ToInt64(DataToWrite.Value)
                                                                m_PreviousEventDrivenTagValue = temp
                                                                If temp <> 0 Then
                                                                    TrueFound = True
                                                                End If
                                                            Catch ex As Exception

                                                            End Try
                                                        End If

                                                        TrueFound = False

                                                    Else

                                                        If DataToWrite.Value.GetType Is GetType(Boolean) Or m_triggerConvertedToInt = True Then

                                                            ' When m_PreviouslyOff is set, the previous value is
                                                            ' reset to False and the flag is cleared. With
                                                            ' FalseToTrue, a True value arriving now fires as a
                                                            ' fresh rising edge.
                                                            If m_PreviouslyOff = True Then
                                                                m_PreviousEventDrivenTagValue = False
                                                                m_PreviouslyOff = False
                                                            End If


                                                            Dim newvalue As Boolean = Convert.ToBoolean(DataToWrite.Value)

                                                            ' Boolean edges are judged by
                                                            ' m_EventDrivenDigitalLogType. Example with previous
                                                            ' False and new True: FalseToTrue fires, TrueToFalse
                                                            ' does not, and Both fires. A repeated True fires
                                                            ' under none of them.
                                                            If m_PreviousEventDrivenTagValue.GetType Is GetType(Boolean) Then

                                                                Select Case m_EventDrivenDigitalLogType
                                                                    Case EventDrivenDigitalLogTypes.FalseToTrue
                                                                        TrueFound = (newvalue And (Not CType(m_PreviousEventDrivenTagValue, Boolean)))
                                                                    Case EventDrivenDigitalLogTypes.TrueToFalse
                                                                        TrueFound = ((Not newvalue) And CType(m_PreviousEventDrivenTagValue, Boolean))
                                                                    Case EventDrivenDigitalLogTypes.Both
                                                                        TrueFound = Not (newvalue = CType(m_PreviousEventDrivenTagValue, Boolean))
                                                                End Select

                                                            Else
                                                                ' If the previous value was stored as a Long, no
                                                                ' edge can be computed, so the new level alone
                                                                ' decides. True fires FalseToTrue, False fires
                                                                ' TrueToFalse, and Both always fires.
                                                                Select Case m_EventDrivenDigitalLogType
                                                                    Case EventDrivenDigitalLogTypes.FalseToTrue
                                                                        TrueFound = newvalue
                                                                    Case EventDrivenDigitalLogTypes.TrueToFalse
                                                                        TrueFound = Not newvalue
                                                                    Case EventDrivenDigitalLogTypes.Both
                                                                        TrueFound = True 'anyway if we are here
                                                                End Select
                                                            End If

                                                            If TrueFound = True Then
                                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                        OASLogs.LogCustomString(m_Name, "ClassDBRuntime:Event Trigger:Boolean Type")
                                                                    End If
                                                                End If
                                                            End If

                                                            ' The new level is remembered whether or not it
                                                            ' fired, so the next edge is measured from it.
                                                            m_PreviousEventDrivenTagValue = newvalue

                                                        Else
                                                            ' Non-Boolean triggers are read as Int64. A value
                                                            ' that cannot be converted throws inside this Try,
                                                            ' does not fire and leaves the previous value
                                                            ' unchanged.
                                                            Try
                                                                temp = Convert.ToInt64(DataToWrite.Value)
                                                                If m_PreviouslyOff = True Then
                                                                    ' After m_PreviouslyOff, the previous value becomes
                                                                    ' an Integer 0, which is not a Long. The next test
                                                                    ' therefore takes the unconditional branch, and any
                                                                    ' nonzero value fires.
                                                                    m_PreviousEventDrivenTagValue = 0

                                                                    m_PreviouslyOff = False
                                                                End If

                                                                ' A Long trigger fires when it changes to a nonzero
                                                                ' value. Example: 0 to 5 fires, 5 to 5 does not, 5
                                                                ' to 0 does not, and 5 to 7 fires.
                                                                If m_PreviousEventDrivenTagValue.GetType Is GetType(Long) Then
                                                                    If (CType(temp, String)) <> (CType(m_PreviousEventDrivenTagValue, String)) Then
                                                                        If temp <> 0 Then
                                                                            TrueFound = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    'it definitely changed
                                                                    If temp <> 0 Then
                                                                        TrueFound = True
                                                                    End If
                                                                End If

                                                                ' The value is stored as a Long, so the next
                                                                ' comparison uses the change test above.
                                                                m_PreviousEventDrivenTagValue = temp
                                                                If TrueFound = True Then
                                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                                        If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                            OASLogs.LogCustomString(m_Name, "ClassDBRuntime:Event Trigger:Integer Type")
                                                                        End If
                                                                    End If
                                                                End If

                                                            Catch ex As Exception

                                                            End Try
                                                        End If

                                                    End If

                                                    ' A fired trigger queues the current row, after
                                                    ' optionally refreshing its cells with a direct
                                                    ' read.
                                                    If TrueFound = True Then

                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then

                                                                If (m_UpdateWithQueryString = True) And (Me.m_StoredProcedureLogging = False) Then
                                                                    OASLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " Event Log Record with Update Query String: " & m_QueryStringToUse)
                                                                Else
                                                                    OASLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " Event Log Record without Update Query")
                                                                End If

                                                            End If
                                                        End If

                                                        If (m_LoggingType = LoggingTypeTypes.EventDriven) Or (m_LoggingType = LoggingTypeTypes.EventDrivenNarrow) Then

                                                            ' With m_PerformOPCDeviceRead, every field tag of
                                                            ' the group is read again at trigger time instead of
                                                            ' relying on the last values received. Field tags
                                                            ' are split into direct OPC items, read through
                                                            ' ReadOPCItems, and other tags, read through
                                                            ' SyncReadTags.
                                                            If m_PerformOPCDeviceRead = True Then

                                                                Dim OPCTagNames As New List(Of String)
                                                                Dim OPCTagNameIndexes As New List(Of Object)

                                                                Dim TagsWithoutOPCItem As New List(Of String)

                                                                ' Each field in m_DBFieldsArray may list several
                                                                ' tags, and every one of them is classified.
                                                                For DBFieldsIndex As Integer = 0 To Me.m_DBFieldsArray.GetLength(0) - 1
                                                                    For Each FieldTagName As String In Me.m_DBFieldsArray(DBFieldsIndex).Tags

                                                                        ' A tag with the DirectOPC: prefix carries its OPC
                                                                        ' item name inline. The prefix is cut off and, when
                                                                        ' present, everything from :DirectOPC onward is
                                                                        ' removed. Example: DirectOPC:Item1:DirectOPC
                                                                        ' becomes Item1.
                                                                        If FieldTagName.StartsWith("DirectOPC:") Then

                                                                            Dim cutIndex As Integer = FieldTagName.IndexOf("DirectOPC:")
                                                                            Dim TempOPCTagName As String = FieldTagName.Substring(cutIndex + "DirectOPC:".Length)

                                                                            If TempOPCTagName.Contains(":DirectOPC") Then
                                                                                cutIndex = TempOPCTagName.IndexOf(":DirectOPC")
                                                                                Dim TempOPCTagName_Final As String = TempOPCTagName.Remove(cutIndex)

                                                                                OPCTagNames.Add(TempOPCTagName_Final)
                                                                            Else

                                                                                OPCTagNames.Add(TempOPCTagName)
                                                                            End If

                                                                            ' OPCTagNames and OPCTagNameIndexes grow in step, so
                                                                            ' position i in one matches position i in the other
                                                                            ' when read results come back.
                                                                            OPCTagNameIndexes.Add(FieldTagName)

                                                                        Else
                                                                            'Here we need to get the OPC tag from the data source in the .value tag.

                                                                            Dim HasOPCItem As Boolean = False

                                                                            ' For a tag ending in .Value, its configuration is
                                                                            ' queried. Only when its ParameterSource is OPCItem
                                                                            ' is the configured OPC item address read directly.
                                                                            ' Anything else falls through to the tag-read list.
                                                                            If FieldTagName.EndsWith(".Value") Then
                                                                                'First extract the tag name and the tag parameter
                                                                                Dim ReferenceTagName As String = ""
                                                                                Dim ReferenceTagParameterName As String = ""
                                                                                Dim ReferenceTagDetail As String = ""
                                                                                Dim DatasourceTag As String = ""
                                                                                OASTags.GetReferenceTagAndParameter(FieldTagName, ReferenceTagName, ReferenceTagDetail, ReferenceTagParameterName, DatasourceTag)

                                                                                'Then we have to retrieve the ParameterSource -- we don't know if it is OPCItem or not -- we are going to assume it is.
                                                                                Dim results As Object() = OASTags.localGetTag_Parameter_Value("Value", "ParameterSource", ReferenceTagParameterName, ReferenceTagDetail, True)

                                                                                If results IsNot Nothing Then

                                                                                    ' results(0) carries a status string and results(1)
                                                                                    ' the value. Any status other than Success leaves
                                                                                    ' the tag for the ordinary read.
                                                                                    If CType(results(0), String) = "Success" Then

                                                                                        'lets check the ParameterSource name first:
                                                                                        If CType(results(1), String) = "OPCItem" Then

                                                                                            'Now we can see if that OPC item has a parameter source
                                                                                            results = OASTags.localGetTag_Parameter_Value("Value", "OPCItem", ReferenceTagParameterName, ReferenceTagDetail, True)

                                                                                            If CType(results(0), String) = "Success" Then

                                                                                                ' The OPC item address configured on the tag becomes
                                                                                                ' the name to read, while the field tag name is kept
                                                                                                ' for locating cells.
                                                                                                Dim TempOPCTagName_Final As String = CType(results(1), String)

                                                                                                OPCTagNames.Add(TempOPCTagName_Final)
                                                                                                OPCTagNameIndexes.Add(FieldTagName)
                                                                                                HasOPCItem = True

                                                                                            End If

                                                                                        End If

                                                                                    End If
                                                                                End If

                                                                            End If

                                                                            ' Tags without a resolved OPC item are read from the
                                                                            ' tag system in one call.
                                                                            If HasOPCItem = False Then
                                                                                TagsWithoutOPCItem.Add(FieldTagName)
                                                                            End If

                                                                        End If

                                                                    Next
                                                                Next

                                                                If TagsWithoutOPCItem.Count > 0 Then
                                                                    Dim TagName_Final As String
                                                                    Dim MultiResults As Object()
                                                                    Dim MultiResults_TagValues() As Object = New Object() {}
                                                                    ' A Nothing reply is handled as a failed read.
                                                                    ' Otherwise element 1 is taken as the value array,
                                                                    ' in the order of the names passed.
                                                                    MultiResults = OASTags.SyncReadTags("INTERNAL_ACCESS_KEY_PLACEHOLDER", "", TagsWithoutOPCItem.ToArray(), False, True)

                                                                    If MultiResults Is Nothing Then
                                                                        result = True
                                                                    Else
                                                                        result = False
                                                                        MultiResults_TagValues = CType(MultiResults(1), Object())
                                                                    End If


                                                                    ' A failed read blanks every cell of these tags, so
                                                                    ' with m_DisableLoggingNullValues set the row will
                                                                    ' not be written.
                                                                    If result = True Then
                                                                        For Each TagName_Final In TagsWithoutOPCItem
                                                                            ' These lookups need every field tag to be a key of
                                                                            ' m_EventDrivenTagIndexes. A missing key throws and
                                                                            ' is reported as error 7 by the handler below.
                                                                            Index = m_EventDrivenTagIndexes(TagName_Final)
                                                                            For j = 0 To Index.NumberOfElements - 1
                                                                                'this is where we make the tags bad
                                                                                m_DataToWriteRow(Index.Rows(j) * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = Nothing
                                                                            Next
                                                                        Next
                                                                    Else
                                                                        ' Values are matched by position: the n-th name read
                                                                        ' gets the n-th value. Names past the end of a short
                                                                        ' result array get Nothing.
                                                                        Dim tagIndex As Integer = 0
                                                                        For Each TagName_Final In TagsWithoutOPCItem
                                                                            Index = m_EventDrivenTagIndexes(TagName_Final)
                                                                            For j = 0 To Index.NumberOfElements - 1
                                                                                If tagIndex < MultiResults_TagValues.GetLength(0) Then
                                                                                    m_DataToWriteRow(Index.Rows(j) * (Me.m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = MultiResults_TagValues(tagIndex)
                                                                                Else
                                                                                    m_DataToWriteRow(Index.Rows(j) * (Me.m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = Nothing
                                                                                End If
                                                                            Next
                                                                            tagIndex += 1
                                                                        Next

                                                                    End If

                                                                End If


                                                                ' Direct OPC items are read asynchronously. A
                                                                ' request is posted under a new GUID handle, and its
                                                                ' result is then polled by that handle.
                                                                If OPCTagNames.Count > 0 Then
                                                                    ' One slot per requested item; each stays Nothing
                                                                    ' until a good value arrives.
                                                                    Dim ParameteterArguments As Object() = New Object(OPCTagNames.Count - 1) {}
                                                                    ' Request arguments by position: 1, the handle, the
                                                                    ' item names, a 60000 ms timeout and True.
                                                                    Dim Arguments As Object() = New Object(5 - 1) {}
                                                                    Dim RequestGuid As System.Guid = System.Guid.NewGuid()
                                                                    Dim ReadHandle As String = RequestGuid.ToString
                                                                    Arguments(0) = 1
                                                                    Arguments(1) = ReadHandle
                                                                    Arguments(2) = OPCTagNames.ToArray()
                                                                    Arguments(3) = 60000 'timeout milliseconds, identifies a bad read, not important here
                                                                    Arguments(4) = True

                                                                    OASDataLog.m_LastProcessDataChangeValuesStep = 9


                                                                    Dim results As Object() = OASNetwork.SecureSetOPCSystemsObject("INTERNAL_ACCESS_KEY_PLACEHOLDER", "", "ReadOPCItems", Arguments)

                                                                    Dim hasFailure As Boolean = False

                                                                    ' A Nothing reply, or any status other than Success,
                                                                    ' counts as a failed request.
                                                                    If results Is Nothing Then
                                                                        hasFailure = True
                                                                    ElseIf CStr(results(0)) = "Success" Then

                                                                        Dim TimedOut As Boolean = True
                                                                        Dim TimeoutCount As Integer = 0

                                                                        ' During polling, Error ends with failure, Timeout
                                                                        ' or Ready ends with results, and any other status
                                                                        ' keeps waiting.
                                                                        Do While TimedOut = True

                                                                            OASDataLog.m_LastProcessDataChangeValuesStep = 10

                                                                            Dim ResultsArray_Status As Object()  'read result
                                                                            ' The result is looked up under ReadOPCItems
                                                                            ' followed by the handle, which ties it to this
                                                                            ' request.
                                                                            ResultsArray_Status = OASNetwork.SecureGetOPCSystemsObject("INTERNAL_ACCESS_KEY_PLACEHOLDER", "", "ReadOPCItems" & ReadHandle, 1)

                                                                            If ResultsArray_Status Is Nothing Then
                                                                                hasFailure = True
                                                                                TimedOut = False
                                                                            Else
                                                                                ' An empty status array cannot be read, so it ends
                                                                                ' the poll as a failure.
                                                                                If ResultsArray_Status.GetLength(0) < 1 Then
                                                                                    hasFailure = True
                                                                                    TimedOut = False
                                                                                Else
                                                                                    If CType(ResultsArray_Status(0), String) = "Error" Then
                                                                                        hasFailure = True
                                                                                        TimedOut = False
                                                                                    ElseIf (CType(ResultsArray_Status(0), String) = "Timeout") Or (CType(ResultsArray_Status(0), String) = "Ready") Then

                                                                                        Dim ResultsArray As Object()

                                                                                        ' Results arrive as value and status pairs, so the
                                                                                        ' tag count is half the array length. Example: three
                                                                                        ' items give six elements, with values at 0, 2 and 4
                                                                                        ' and statuses at 1, 3 and 5.
                                                                                        ResultsArray = CType(ResultsArray_Status(1), Object())  'arguments to read result

                                                                                        Dim TagCount As Integer = CInt(ResultsArray.GetLength(0) / 2)

                                                                                        ' A count mismatch means positions cannot be
                                                                                        ' matched, so the whole read is treated as failed.
                                                                                        If TagCount <> OPCTagNames.Count Then
                                                                                            hasFailure = True
                                                                                        Else
                                                                                            For loop_2 As Integer = 0 To TagCount - 1

                                                                                                ' Only items whose status element equals 0 keep a
                                                                                                ' value; the others stay Nothing.
                                                                                                If CType(ResultsArray(loop_2 * 2 + 1), String) = 0 Then
                                                                                                    ParameteterArguments(loop_2) = ResultsArray(loop_2 * 2)
                                                                                                End If
                                                                                            Next

                                                                                        End If

                                                                                        TimedOut = False
                                                                                    End If
                                                                                End If
                                                                            End If

                                                                            ' Each poll waits 100 ms. After 101 polls, roughly
                                                                            ' ten seconds, the loop stops even without a final
                                                                            ' status. In that case failure is not flagged, and
                                                                            ' every item keeps its Nothing slot.
                                                                            Thread.Sleep(100)
                                                                            TimeoutCount += 1

                                                                            If TimeoutCount > 100 Then
                                                                                TimedOut = False
                                                                            End If

                                                                        Loop

                                                                        If ParameteterArguments Is Nothing Then
                                                                            hasFailure = True
                                                                        End If

                                                                    Else
                                                                        hasFailure = True
                                                                    End If

                                                                    ' On failure, every cell of the direct OPC tags is
                                                                    ' blanked. On success, cells are filled by position,
                                                                    ' so the n-th field tag receives the n-th read
                                                                    ' value.
                                                                    If hasFailure = True Then
                                                                        For Each TagName_Final As String In OPCTagNameIndexes
                                                                            Index = m_EventDrivenTagIndexes(TagName_Final)
                                                                            For j = 0 To Index.NumberOfElements - 1
                                                                                'this is where we make the tags bad
                                                                                m_DataToWriteRow(Index.Rows(j) * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = Nothing

                                                                            Next
                                                                        Next
                                                                    Else
                                                                        Dim tagIndex As Integer = 0
                                                                        For Each TagName_Final As String In OPCTagNameIndexes
                                                                            Index = m_EventDrivenTagIndexes(TagName_Final)
                                                                            For j = 0 To Index.NumberOfElements - 1
                                                                                If tagIndex < ParameteterArguments.GetLength(0) Then
                                                                                    m_DataToWriteRow(Index.Rows(j) * (Me.m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = ParameteterArguments(tagIndex)
                                                                                Else
                                                                                    m_DataToWriteRow(Index.Rows(j) * (Me.m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = Nothing
                                                                                End If
                                                                            Next
                                                                            tagIndex = tagIndex + 1
                                                                        Next
                                                                    End If


                                                                End If

                                                            End If

                                                            ' Every event row is stamped with the trigger's
                                                            ' timestamp, not with the time of any device read.
                                                            For j = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                                                m_DataToWriteRow(j * (m_NumberOfEventDrivenColumnsPerEvent + 1)) = DataToWrite.TimeStamp
                                                            Next

                                                            OASDataLog.m_LastProcessDataChangeValuesStep = 11

                                                            If m_LoggingActive = True Or (m_RuntimeHasBeenStartAtLeastOnce = True And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then

                                                                Dim WriteRecord As Boolean = True

                                                                ' This uses the same all-or-nothing null rule as
                                                                ' data-change rows: one missing cell drops the whole
                                                                ' record.
                                                                If m_DisableLoggingNullValues = True Then

                                                                    For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                                                        If m_DataToWriteRow(k) Is Nothing Then
                                                                            WriteRecord = False
                                                                            Exit For
                                                                        End If

                                                                    Next

                                                                End If


                                                                If WriteRecord = True Then

                                                                    ' When confirmation, error or update-query handling
                                                                    ' is configured, the row is queued and sent at once
                                                                    ' with PutQueueIntoWriteArrayAndSend, one record per
                                                                    ' send. Otherwise it only joins m_DataToWriteQueue
                                                                    ' and is sent after the loop with any other rows
                                                                    ' from this call.
                                                                    If (Me.m_UseTagValueForConfirmation = True) Or (Me.m_UseTagValueForErrors = True) Or (Me.m_UpdateWithQueryString = True) Then

                                                                        OASDataLog.m_LastProcessDataChangeValuesStep = 12

                                                                        'This code does not apply to delimited files.  Requires Count of elements in the log file
                                                                        For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                                                            m_DataToWriteQueue.Enqueue(m_DataToWriteRow(k))

                                                                        Next
                                                                        m_DataToWriteRowCount += 1

                                                                        If (m_UpdateWithQueryString = True) And (m_StoredProcedureLogging = False) Then
                                                                            m_AtLeaseOneRecordContainsUpdate = True
                                                                        End If

                                                                        OASDataLog.m_LastProcessDataChangeValuesStep = 121

                                                                        If m_UseUpdateQueue Then

                                                                            SyncLock (m_UpdateQueue)
                                                                                For n = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                                                                    m_UpdateQueue.Enqueue(New ClassUpdateQuery((Me.m_UpdateWithQueryString = True And m_StoredProcedureLogging = False), m_InsertIfQueryRecordsDoNotExist, Me.m_QueryStringToUse))
                                                                                Next
                                                                            End SyncLock

                                                                        End If

                                                                        PutQueueIntoWriteArrayAndSend(CurrentTime, m_LoggingActive)

                                                                    Else

                                                                        OASDataLog.m_LastProcessDataChangeValuesStep = 13
                                                                        'This code does not apply to delimited files.  Requires Count of elements in the log file
                                                                        For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                                                            m_DataToWriteQueue.Enqueue(m_DataToWriteRow(k))

                                                                        Next
                                                                        m_DataToWriteRowCount += 1

                                                                        If (m_UpdateWithQueryString = True) And (m_StoredProcedureLogging = False) Then
                                                                            m_AtLeaseOneRecordContainsUpdate = True
                                                                        End If

                                                                        If m_UseUpdateQueue Then

                                                                            SyncLock (m_UpdateQueue)
                                                                                For n = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                                                                    m_UpdateQueue.Enqueue(New ClassUpdateQuery((Me.m_UpdateWithQueryString = True And m_StoredProcedureLogging = False), m_InsertIfQueryRecordsDoNotExist, Me.m_QueryStringToUse))
                                                                                Next
                                                                            End SyncLock

                                                                        End If

                                                                    End If


                                                                End If

                                                            End If

                                                        End If
                                                    End If
                                                    ' The failure branch sets m_SystemErrorProcess7. The
                                                    ' next trigger evaluation that completes logs a
                                                    ' single OK and clears the flag, pairing each error
                                                    ' report with a recovery report.
                                                    If Me.m_SystemErrorProcess7 = True Then
                                                        m_SystemErrorProcess7 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 007", 7, "ClassDBRuntime: ProcessDataChangeValues: Event Driven Logging Triggering log: Logging Group: " & m_Name & " OK", False, False, "")
                                                    End If

                                                Catch ex As Exception

                                                    ' Any failure during trigger handling, including the
                                                    ' device reads, is logged as error 7. The loop then
                                                    ' continues with the next queued item.
                                                    OASDataLog.m_LastProcessDataChangeValuesStep = 14
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 007", 7, "ClassDBRuntime: ProcessDataChangeValues: Event Driven Logging Failure in triggering log: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                    Me.m_SystemErrorProcess7 = True

                                                End Try


                                            End If

                                        End If
                                    End If
                                Next
                            End SyncLock

                            OASDataLog.m_LastProcessDataChangeValuesStep = 15

                            OASDataLog.m_LastProcessDataChangeValuesName = m_Name

                            ' The open DataChangeRow row is written here because no later change
                            ' in this call will close it. It holds the latest values placed for
                            ' every column, not only those that counted.
                            If UpdateDateTime_TagRecordTimeStamp = True Then

                                OASDataLog.m_LastProcessDataChangeValuesStep = 1501

                                If OASLogs.m_LogTransactionsDataLog = True Then
                                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                        OASLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessDataChangeValues Logging Record because of needsToLogDataChangeRowRecord")
                                    End If
                                End If

                                OASDataLog.m_LastProcessDataChangeValuesStep = 1502

                                If (m_LoggingActive = True) Or (m_RuntimeHasBeenStartAtLeastOnce = True And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then

                                    OASDataLog.m_LastProcessDataChangeValuesStep = 1503

                                    Dim WriteRecord2 As Boolean = True

                                    ' Same null rule as for closed rows: any Nothing slot drops
                                    ' this record.
                                    If m_DisableLoggingNullValues = True Then

                                        For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                            If m_DataToWriteRow(k) Is Nothing Then
                                                WriteRecord2 = False
                                                Exit For
                                            End If

                                        Next

                                    End If


                                    ' The record is queued with matching update entries. The send
                                    ' below picks it up together with any other queued rows.
                                    If WriteRecord2 = True Then

                                        'This code does not apply to delimited files.  Requires Count of elements in the log file
                                        For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                            m_DataToWriteQueue.Enqueue(m_DataToWriteRow(k))

                                        Next

                                        OASDataLog.m_LastProcessDataChangeValuesStep = 1504

                                        m_DataToWriteRowCount += 1

                                        If (m_UpdateWithQueryString = True) And (m_StoredProcedureLogging = False) Then
                                            m_AtLeaseOneRecordContainsUpdate = True
                                        End If

                                        OASDataLog.m_LastProcessDataChangeValuesStep = 1505

                                        If m_UseUpdateQueue Then

                                            SyncLock (m_UpdateQueue)

                                                OASDataLog.m_LastProcessDataChangeValuesStep = 1506

                                                For k = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                                    m_UpdateQueue.Enqueue(New ClassUpdateQuery((Me.m_UpdateWithQueryString = True And m_StoredProcedureLogging = False), m_InsertIfQueryRecordsDoNotExist, Me.m_QueryStringToUse))
                                                Next

                                            End SyncLock

                                        End If

                                        OASDataLog.m_LastProcessDataChangeValuesStep = 1507

                                    End If

                                Else

                                    OASDataLog.m_LastProcessDataChangeValuesStep = 1508


                                    If (m_LoggingType = LoggingTypeTypes.DataChangeNarrow) Or (m_LoggingType = LoggingTypeTypes.Merlin) Then
                                        OASDataLog.m_LastProcessDataChangeValuesStep = 1509
                                        m_DataToWriteArray = New Object(-1) {}
                                        If m_UseUpdateQueue Then
                                            SyncLock (m_UpdateQueue)
                                                OASDataLog.m_LastProcessDataChangeValuesStep = 1510
                                                m_UpdateQueue = New ConcurrentQueue(Of Object)
                                            End SyncLock
                                        End If
                                        OASDataLog.m_LastProcessDataChangeValuesStep = 1511
                                        m_AtLeaseOneRecordContainsUpdate = False
                                        OASDataLog.m_LastProcessDataChangeValuesStep = 1512
                                        m_DataToWriteQueue = New ConcurrentQueue(Of Object)
                                        OASDataLog.m_LastProcessDataChangeValuesStep = 1513
                                        m_DataToWriteRowCount = 0

                                    End If

                                End If

                                OASDataLog.m_LastProcessDataChangeValuesStep = 1514

                            End If


                            ' Rows queued during this call, by trigger handling or by the open-row
                            ' write above, are sent in one call to PutQueueIntoWriteArrayAndSend.
                            If m_DataToWriteRowCount > 0 Then
                                OASDataLog.m_LastProcessDataChangeValuesStep = 1515
                                PutQueueIntoWriteArrayAndSend(CurrentTime, m_LoggingActive)
                            End If

                            OASDataLog.m_LastProcessDataChangeValuesStep = 1516

                        Else

                            ' Continuous and snapshot types keep m_LastDateTime as the time of the
                            ' newest record slot. It is set once from CurrentTime through
                            ' GetBaseDate, which receives the logging rate converted from seconds
                            ' to milliseconds.
                            If Me.m_LastDateTimeIsSet = False Then

                                m_LastDateTime = GetBaseDate(CurrentTime, m_LoggingRate * 1000.0)
                                Me.m_LastDateTimeIsSet = True

                                If OASLogs.m_LogTransactionsDataLog = True Then
                                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                        OASLogs.LogCustomString(m_Name, "ClassDBRuntime: ProcessDataChangeValues: Getting Base Date from CurrentTime.  Last Record Time set to " & m_LastDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                    End If
                                End If

                            End If

                            OASDataLog.m_LastProcessDataChangeValuesStep = 16

                            Dim TagsTempValue As ClassClientTagData
                            Dim TagsRecordFound As Boolean
                            ' The same lock as the row path guards the last-value table for this
                            ' whole pass.
                            SyncLock (m_DataChangeRowTagValuesHashtable)

                                OASDataLog.m_LastProcessDataChangeValuesStep = 17

                                For i = 0 To NumberOfElements - 1

                                    Dim obj As Object = Nothing
                                    Me.m_DataChangeQueue.TryDequeue(obj)
                                    DataToWrite = obj

                                    ' Query-string capture works as in the row path, so the latest
                                    ' good value of that tag is used by update entries created
                                    ' later.
                                    If m_TagForQueryString = DataToWrite.TagName And m_UseTagValueForQueryString Then
                                        If DataToWrite.Quality = True Then
                                            Try
                                                m_QueryStringToUse = DataToWrite.Value
                                            Catch
                                                m_QueryStringToUse = "?????"
                                            End Try
                                        Else
                                            m_QueryStringToUse = "?????"
                                        End If

                                    End If

                                    ' A change counts when the quality differs, the timestamp
                                    ' differs, or a good value's string form differs. Unlike the
                                    ' row path, there is no deadband and no way to turn off the
                                    ' timestamp test.
                                    If m_EventDrivenTagIndexes.ContainsKey(DataToWrite.TagName) = True Then

                                        'Evaluate whether the values have changed.  If not, we don't need to log this record, just update the tags in the dict.


                                        Tagsflag = False

                                        If m_DataChangeRowTagValuesHashtable.ContainsKey(DataToWrite.TagName) = True Then
                                            TagsRecordFound = True
                                            TagsTempValue = CType(m_DataChangeRowTagValuesHashtable(DataToWrite.TagName), ClassClientTagData)

                                            If Not (TagsTempValue.Quality = DataToWrite.Quality) Then
                                                'Update the value to the runtime list:
                                                m_DataChangeRowTagValuesHashtable(DataToWrite.TagName) = DataToWrite
                                                Tagsflag = True

                                            Else

                                                If Not (CType(TagsTempValue.TimeStamp, Date) = CType(DataToWrite.TimeStamp, Date)) Then
                                                    'Update the value to the runtime list:
                                                    m_DataChangeRowTagValuesHashtable(DataToWrite.TagName) = DataToWrite
                                                    Tagsflag = True
                                                Else

                                                    If DataToWrite.Quality = True Then

                                                        If Not (CType(TagsTempValue.Value, String) = CType(DataToWrite.Value, String)) Then
                                                            'Update the value to the runtime list:
                                                            m_DataChangeRowTagValuesHashtable(DataToWrite.TagName) = DataToWrite
                                                            Tagsflag = True


                                                        End If

                                                    End If

                                                End If

                                            End If


                                        Else

                                            'Add the value to the runtime list:
                                            m_DataChangeRowTagValuesHashtable.Add(DataToWrite.TagName, DataToWrite)
                                            ' A tag seen for the first time counts but does not
                                            ' carry records up, because no earlier value has
                                            ' records to complete.
                                            TagsRecordFound = False
                                            Tagsflag = True

                                        End If

                                        ' For a counted change of a known tag, CarryUpValues runs
                                        ' with the new timestamp before LastValuesArray and
                                        ' m_DataToWriteArray receive the new value. It therefore
                                        ' works with the values as they stood before this change.
                                        If (Tagsflag = True) Then

                                            If TagsRecordFound = True Then
                                                OASDataLog.m_LastProcessDataChangeValuesStep = 18
                                                CarryUpValues(DataToWrite.TimeStamp)
                                                OASDataLog.m_LastProcessDataChangeValuesStep = 19
                                            End If
                                            ' m_LastLocalDateTime records m_LastDateTime as the
                                            ' time of the last counted change. The staleness check
                                            ' after the loop compares it with CurrentTime.
                                            m_LastLocalDateTime = m_LastDateTime
                                        End If

                                        Index = m_EventDrivenTagIndexes(DataToWrite.TagName)

                                        DataTemp = DataToWrite.Value


                                        ' ContinuousNarrow coerces values to the group's single
                                        ' configured type and trims strings. A failed conversion
                                        ' keeps the raw value.
                                        If m_LoggingType = LoggingTypeTypes.ContinuousNarrow Then

                                            Try

                                                Select Case m_DataChangeValueDataType
                                                    Case ClassDBRuntime.DataTypeTypes.BooleanData
                                                        DataTemp = Convert.ToBoolean(DataTemp)
                                                    Case ClassDBRuntime.DataTypeTypes.DoubleFloatData
                                                        DataTemp = Convert.ToDouble(DataTemp)
                                                    Case ClassDBRuntime.DataTypeTypes.IntegerData
                                                        DataTemp = Convert.ToInt32(DataTemp)
                                                    Case ClassDBRuntime.DataTypeTypes.LongInteger
                                                        DataTemp = Convert.ToInt64(DataTemp)
                                                    Case ClassDBRuntime.DataTypeTypes.SByteInteger
                                                        DataTemp = Convert.ToSByte(DataTemp)
                                                    Case ClassDBRuntime.DataTypeTypes.ShortInteger
                                                        DataTemp = Convert.ToInt16(DataTemp)
                                                    Case ClassDBRuntime.DataTypeTypes.SingleFloatData
                                                        DataTemp = Convert.ToSingle(DataTemp)
                                                    Case ClassDBRuntime.DataTypeTypes.StringData, ClassDBRuntime.DataTypeTypes.NChar, ClassDBRuntime.DataTypeTypes.Varchar, ClassDBRuntime.DataTypeTypes.NVarchar
                                                        DataTemp = DataTemp.ToString.Trim
                                                End Select

                                            Catch ex As Exception

                                            End Try


                                        End If


                                        ' LastValuesArray holds one Object array per event row,
                                        ' indexed by column without the timestamp offset. It is
                                        ' updated for every change, counted or not.
                                        For j = 0 To Index.NumberOfElements - 1

                                            TempArray = CType(LastValuesArray(Index.Rows(j)), Object())

                                            If DataToWrite.Quality = True Then
                                                TempArray(Index.Columns(j)) = DataTemp
                                            Else
                                                TempArray(Index.Columns(j)) = Nothing
                                            End If

                                        Next

                                        ' For a counted change, this finds which buffered records
                                        ' receive the value. temp becomes the number of logging
                                        ' periods between the change and m_LastDateTime, rounded
                                        ' up.
                                        If Tagsflag = True Then

                                            ' Example: rate 1 s, m_LastDateTime 10:00:05, change
                                            ' at 10:00:02.5. The elapsed time is 2.5 s, integer
                                            ' division gives 2, and the 0.5 s remainder raises it
                                            ' to 3. A change at or after m_LastDateTime gives 0 or
                                            ' less, which is clamped to 0.
                                            Elapsedtime = m_LastDateTime.Subtract(DataToWrite.TimeStamp)
                                            temp = Elapsedtime.Ticks \ CLng(m_LoggingRate * TimeSpan.TicksPerSecond)

                                            If temp < 0 Then
                                                temp = 0
                                            End If

                                            If (Elapsedtime.Ticks Mod (m_LoggingRate * TimeSpan.TicksPerSecond)) > 0 Then
                                                temp += 1
                                            End If

                                            Dim limit1 As Integer
                                            Dim limit2 As Integer

                                            If m_NumberOfContinuousValues > 0 Then

                                                ' A change older than the whole buffer first writes
                                                ' its value into every buffered record.
                                                If temp >= m_NumberOfContinuousValues Then
                                                    For n = 0 To m_NumberOfContinuousValues - 1
                                                        'We have the right set of columns and rows.  Next all we need is the right number of elements in each row


                                                        For j = 0 To Index.NumberOfElements - 1

                                                            If DataToWrite.Quality = True Then
                                                                ' Record n starts at m_NumberOfWriteHeaderRows + n *
                                                                ' rows * (columns + 1), and the cell offset inside
                                                                ' it is the same as in m_DataToWriteRow. Example: 5
                                                                ' header entries, 1 row, 3 columns, record 2, column
                                                                ' 1 gives 5 + 2 * 4 + 0 + 1 + 1 = 15.
                                                                m_DataToWriteArray(m_NumberOfWriteHeaderRows + n * m_NumberOfEventDrivenRowsPerEvent * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Rows(j) * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = DataTemp
                                                            Else
                                                                m_DataToWriteArray(m_NumberOfWriteHeaderRows + n * m_NumberOfEventDrivenRowsPerEvent * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Rows(j) * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = Nothing
                                                            End If

                                                        Next

                                                    Next
                                                End If

                                                ' The first record to update is the record count
                                                ' minus the periods back, kept between 0 and the
                                                ' count. Example: 5 records and temp 3 give 2, so
                                                ' writing starts at record 2. temp 0 gives 5, so
                                                ' only the slot after the last buffered record is
                                                ' written.
                                                limit1 = CInt(m_NumberOfContinuousValues - temp)
                                                If limit1 < 0 Then
                                                    limit1 = 0
                                                Else
                                                    If limit1 > m_NumberOfContinuousValues Then
                                                        limit1 = m_NumberOfContinuousValues
                                                    End If
                                                End If

                                            Else

                                                ' With no buffered records, writing starts at record
                                                ' slot 0.
                                                limit1 = 0

                                            End If

                                            ' Writing continues up to and including record index
                                            ' m_NumberOfContinuousValues.
                                            limit2 = m_NumberOfContinuousValues

                                            If (m_UpdateWithQueryString = True) And (m_StoredProcedureLogging = False) Then
                                                m_AtLeaseOneRecordContainsUpdate = True
                                            End If

                                            OASDataLog.m_LastProcessDataChangeValuesStep = 20

                                            ' The update queue is topped up to one entry per row
                                            ' of every buffered record and is never trimmed here.
                                            ' Entries already present keep the query string they
                                            ' were created with.
                                            If m_UseUpdateQueue Then

                                                SyncLock (m_UpdateQueue)
                                                    While m_UpdateQueue.Count < (m_NumberOfContinuousValues * m_NumberOfEventDrivenRowsPerEvent)
                                                        m_UpdateQueue.Enqueue(New ClassUpdateQuery((Me.m_UpdateWithQueryString = True And m_StoredProcedureLogging = False), m_InsertIfQueryRecordsDoNotExist, Me.m_QueryStringToUse))
                                                    End While
                                                End SyncLock

                                            End If

                                            OASDataLog.m_LastProcessDataChangeValuesStep = 21

                                            'This is a hack fix to order out of bounds error when logging.
                                            Do
                                                ' Cells are written record by record from limit1 up
                                                ' to limit2 inclusive. An index outside
                                                ' m_DataToWriteArray throws, and the Catch just ends
                                                ' the loop, keeping the writes already made.
                                                Try
                                                    For j = 0 To Index.NumberOfElements - 1

                                                        If DataToWrite.Quality = True Then
                                                            m_DataToWriteArray(m_NumberOfWriteHeaderRows + limit1 * m_NumberOfEventDrivenRowsPerEvent * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Rows(j) * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = DataTemp
                                                        Else
                                                            m_DataToWriteArray(m_NumberOfWriteHeaderRows + limit1 * m_NumberOfEventDrivenRowsPerEvent * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Rows(j) * (m_NumberOfEventDrivenColumnsPerEvent + 1) + Index.Columns(j) + 1) = Nothing
                                                        End If

                                                    Next

                                                    limit1 += 1
                                                    If limit1 > limit2 Then
                                                        Exit Do
                                                    End If
                                                Catch ex As Exception
                                                    Exit Do
                                                End Try
                                            Loop


                                            OASDataLog.m_LastProcessDataChangeValuesStep = 22
                                        End If

                                    End If

                                    'Should not log at every change unless logging in snapshot mode

                                    If i = (NumberOfElements - 1) Then
                                        ' The timestamp of the last item in the batch, whatever
                                        ' tag it belongs to, becomes m_LastServiceTimeUpdate, the
                                        ' newest source time the group has seen. The staleness
                                        ' check below relies on it.
                                        m_LastServiceTimeUpdate = DataToWrite.TimeStamp
                                        m_LastServiceTimeUpdateSet = True
                                    End If

                                    ' In Snapshot mode the trigger tag fires a record. The edge
                                    ' rules match the event-driven ones, except that
                                    ' m_PreviouslyOff and m_triggerConvertedToInt are not
                                    ' consulted, so only real Boolean values use the Boolean
                                    ' rules.
                                    If (m_LoggingType = LoggingTypeTypes.Snapshot) Then
                                        OASDataLog.m_LastProcessDataChangeValuesStep = 23

                                        If m_TagForEventDrivenLogging = DataToWrite.TagName Then

                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then

                                                    Try
                                                        If DataToWrite.Quality = True Then
                                                            OASLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " EventTriggerTag Value: " & DataToWrite.Value.ToString())
                                                        Else
                                                            OASLogs.LogCustomString(m_Name, "***** Error " & "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " EventTriggerTag Value is bad")
                                                        End If
                                                    Catch ex As Exception
                                                        OASLogs.LogCustomString(m_Name, "***** Error " & "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " EventTriggerTag Value could not be converted to string")
                                                    End Try

                                                End If
                                            End If


                                            If DataToWrite.Quality = True Then
                                                TrueFound = False


                                                Try

                                                    ' The first good trigger value is only a baseline
                                                    ' and never fires. If it cannot be converted to
                                                    ' Int64, the next value is again a baseline.
                                                    If m_PreviousEventDrivenTagValue Is Nothing Then
                                                        'Try because can't convert all variables to boolean

                                                        If DataToWrite.Value.GetType Is GetType(Boolean) Then
                                                            TrueFound = Convert.ToBoolean(DataToWrite.Value)
                                                            m_PreviousEventDrivenTagValue = TrueFound
                                                        Else
                                                            Try
                                                                temp = Convert.ToInt64(DataToWrite.Value)
                                                                m_PreviousEventDrivenTagValue = temp
                                                                If temp <> 0 Then
                                                                    TrueFound = True
                                                                End If
                                                            Catch ex As Exception

                                                            End Try
                                                        End If

                                                        TrueFound = False

                                                    Else

                                                        ' Boolean edges follow m_EventDrivenDigitalLogType
                                                        ' as in event-driven mode. When the previous value
                                                        ' was a Long, the new level alone decides.
                                                        If DataToWrite.Value.GetType Is GetType(Boolean) Then
                                                            Dim newvalue As Boolean = Convert.ToBoolean(DataToWrite.Value)

                                                            If m_PreviousEventDrivenTagValue.GetType Is GetType(Boolean) Then
                                                                Select Case m_EventDrivenDigitalLogType
                                                                    Case EventDrivenDigitalLogTypes.FalseToTrue
                                                                        TrueFound = (newvalue And (Not CType(m_PreviousEventDrivenTagValue, Boolean)))
                                                                    Case EventDrivenDigitalLogTypes.TrueToFalse
                                                                        TrueFound = ((Not newvalue) And CType(m_PreviousEventDrivenTagValue, Boolean))
                                                                    Case EventDrivenDigitalLogTypes.Both
                                                                        TrueFound = Not (newvalue = CType(m_PreviousEventDrivenTagValue, Boolean))
                                                                End Select

                                                            Else
                                                                Select Case m_EventDrivenDigitalLogType
                                                                    Case EventDrivenDigitalLogTypes.FalseToTrue
                                                                        TrueFound = newvalue
                                                                    Case EventDrivenDigitalLogTypes.TrueToFalse
                                                                        TrueFound = Not newvalue
                                                                    Case EventDrivenDigitalLogTypes.Both
                                                                        TrueFound = True 'anyway if we are here
                                                                End Select
                                                            End If

                                                            If TrueFound = True Then
                                                                If OASLogs.m_LogTransactionsDataLog = True Then
                                                                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                        OASLogs.LogCustomString(m_Name, "ClassDBRuntime:Event Trigger:Boolean Type")
                                                                    End If
                                                                End If
                                                            End If

                                                            m_PreviousEventDrivenTagValue = newvalue


                                                        Else
                                                            ' A non-Boolean trigger fires when it changes to a
                                                            ' nonzero Int64. When the previous value was stored
                                                            ' as a Boolean, any nonzero value fires. A value
                                                            ' that cannot be converted never fires.
                                                            Try
                                                                temp = Convert.ToInt64(DataToWrite.Value)
                                                                If m_PreviousEventDrivenTagValue.GetType Is GetType(Long) Then
                                                                    If (CType(temp, String)) <> (CType(m_PreviousEventDrivenTagValue, String)) Then
                                                                        If temp <> 0 Then
                                                                            TrueFound = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    'it definitely changed
                                                                    If temp <> 0 Then
                                                                        TrueFound = True
                                                                    End If
                                                                End If

                                                                m_PreviousEventDrivenTagValue = temp
                                                                If TrueFound = True Then
                                                                    If OASLogs.m_LogTransactionsDataLog = True Then
                                                                        If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                                            OASLogs.LogCustomString(m_Name, "ClassDBRuntime:Event Trigger:Integer Type")
                                                                        End If
                                                                    End If
                                                                End If

                                                            Catch ex As Exception

                                                            End Try
                                                        End If


                                                    End If

                                                    If TrueFound = True Then
                                                        If OASLogs.m_LogTransactionsDataLog = True Then
                                                            If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then

                                                                If (m_UpdateWithQueryString = True) And (Me.m_StoredProcedureLogging = False) Then
                                                                    OASLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " Event Log Record with Update Query String: " & m_QueryStringToUse)
                                                                Else
                                                                    OASLogs.LogCustomString(m_Name, "ClassDBRuntime:ProcessDataChangeValues: Logging Group: " & m_Name & " Event Log Record without Update Query")
                                                                End If

                                                            End If
                                                        End If

                                                        OASDataLog.m_LastProcessDataChangeValuesStep = 24

                                                        If (m_LoggingActive = True) Or (m_RuntimeHasBeenStartAtLeastOnce = True And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then
                                                            ' Before sending, the buffer is moved forward to
                                                            ' cover the trigger time. When the last entry of
                                                            ' m_DataToWriteArray is filled and the trigger is
                                                            ' newer than m_LastDateTime, records are carried up
                                                            ' to the trigger time. If the trigger lies within
                                                            ' one period, they are carried up to exactly one
                                                            ' period past m_LastDateTime.
                                                            If m_DataToWriteArray(m_DataToWriteArray.GetLength(0) - 1) IsNot Nothing Then
                                                                If DataToWrite.TimeStamp > m_LastDateTime Then
                                                                    ' Example: rate 1 s and m_LastDateTime 10:00:05. A
                                                                    ' trigger at 10:00:05.4 carries up to 10:00:06, and
                                                                    ' a trigger at 10:00:07.2 carries up to 10:00:07.2.
                                                                    If DataToWrite.TimeStamp > (m_LastDateTime.AddTicks(CLng(m_LoggingRate * TimeSpan.TicksPerSecond))) Then
                                                                        CarryUpValues(DataToWrite.TimeStamp)
                                                                    Else
                                                                        CarryUpValues(m_LastDateTime.AddTicks(CLng(m_LoggingRate * TimeSpan.TicksPerSecond)))
                                                                    End If
                                                                    m_LastLocalDateTime = m_LastDateTime
                                                                End If

                                                            Else
                                                                ' When the last entry is unfilled, records are
                                                                ' carried up only if the trigger lies more than one
                                                                ' period past m_LastDateTime.
                                                                If DataToWrite.TimeStamp > (m_LastDateTime.AddTicks(CLng(m_LoggingRate * TimeSpan.TicksPerSecond))) Then
                                                                    CarryUpValues(DataToWrite.TimeStamp)
                                                                    m_LastLocalDateTime = m_LastDateTime
                                                                End If
                                                            End If

                                                            ' The snapshot is sent now, with Snapshot as the
                                                            ' type and True in the position that ImmediateWrite
                                                            ' fills in the continuous send below.
                                                            SendLogData(CurrentTime, m_NumberOfEventDrivenRowsPerEvent, m_NumberOfEventDrivenColumnsPerEvent, LoggingTypeTypes.Snapshot, True, True, m_LoggingActive)

                                                        End If
                                                        OASDataLog.m_LastProcessDataChangeValuesStep = 25
                                                    End If
                                                    ' Latch for error 8: after a failed trigger
                                                    ' evaluation, the next one that completes logs OK
                                                    ' once and clears the flag.
                                                    If Me.m_SystemErrorProcess8 = True Then
                                                        m_SystemErrorProcess8 = False
                                                        OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 008", 8, "ClassDBRuntime: ProcessDataChangeValues: Event Driven Logging Triggering log: Logging Group: " & m_Name & " OK", False, False, "")
                                                    End If

                                                Catch ex As Exception
                                                    ' A failure while evaluating or sending a snapshot
                                                    ' is logged as error 8, and the loop continues with
                                                    ' the next item.
                                                    OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 008", 8, "ClassDBRuntime: ProcessDataChangeValues: Event Driven Logging Failure in triggering log: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                    m_SystemErrorProcess8 = True

                                                End Try


                                            End If
                                        End If
                                    End If

                                Next

                            End SyncLock

                            Dim TagValueDelay As Integer

                            ' This sets the gap allowed before records are forced forward. With
                            ' immediate writes and a known service time, it is the logging rate
                            ' plus 2 s. Otherwise it is the rate plus the client watchdog rate,
                            ' with a minimum of 10. Example: rate 1 s and watchdog 5 give 6,
                            ' raised to 10.
                            If (m_WriteDataImmediately = True) And (m_LastServiceTimeUpdateSet = True) Then
                                TagValueDelay = CInt(m_LoggingRate + 2)
                            Else
                                TagValueDelay = CInt(m_LoggingRate + ModuleCommon.ClientWatchDogRate)
                                If TagValueDelay < 10 Then TagValueDelay = 10
                            End If

                            Try
                                ' If the last counted change is further than the allowed gap from
                                ' CurrentTime in either direction, records are carried up to 2 s
                                ' before the newest source time. This keeps the buffer moving when
                                ' tags stop changing, but only after m_LastServiceTimeUpdate has
                                ' been set.
                                Elapsedtime = m_LastLocalDateTime.Subtract(CurrentTime)
                                If (Elapsedtime.TotalSeconds > TagValueDelay) Or (Elapsedtime.TotalSeconds < -TagValueDelay) Then


                                    If m_LastServiceTimeUpdateSet = True Then

                                        Elapsedtime = m_LastServiceTimeUpdate.Subtract(CurrentTime)
                                        ' The transaction log notes the carry-up only when the
                                        ' newest source time is also outside the gap from
                                        ' CurrentTime.
                                        If (Elapsedtime.TotalSeconds > TagValueDelay) Or (Elapsedtime.TotalSeconds < -TagValueDelay) Then
                                            If OASLogs.m_LogTransactionsDataLog = True Then
                                                If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                                    OASLogs.LogCustomString(m_Name, "*** ClassDBRuntime: ProcessDataChangeValues: Had to Carry Up Values from different time stamp m_LastLocalDateTime: " & m_LastLocalDateTime.ToString("MM/dd/yyyy HH:mm:ss.fff") & " CurrentTime: " & CurrentTime.ToString("MM/dd/yyyy HH:mm:ss.fff") & " m_LastServiceTimeUpdate: " & m_LastServiceTimeUpdate.ToString("MM/dd/yyyy HH:mm:ss.fff"))
                                                End If
                                            End If
                                        End If

                                        OASDataLog.m_LastProcessDataChangeValuesStep = 26
                                        CarryUpValues(m_LastServiceTimeUpdate.AddSeconds(-2))

                                        ' Resetting m_LastLocalDateTime restarts the gap
                                        ' measurement from the new m_LastDateTime, so the forced
                                        ' carry-up does not repeat on every call.
                                        m_LastLocalDateTime = m_LastDateTime

                                    End If
                                End If
                            Catch ex As Exception
                                ' A failure here goes only to the optional transaction log and
                                ' does not raise error 9.
                                If OASLogs.m_LogTransactionsDataLog = True Then
                                    If (OASLogs.m_LogTransactionsDataLog_Group = "") OrElse (OASLogs.m_LogTransactionsDataLog_Group = m_Name) Then
                                        OASLogs.LogCustomString(m_Name, "ClassDBRuntime: ProcessDataChangeValues: Error 01: " & ex.Message)
                                    End If
                                End If
                            End Try

                            If m_NumberOfContinuousValues > 0 Then


                                OASDataLog.m_LastProcessDataChangeValuesStep = 27

                                If (m_LoggingActive = True) Or (m_RuntimeHasBeenStartAtLeastOnce = True And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then

                                    ' A continuous buffer is sent when ImmediateWrite is set, when
                                    ' the rate is 10 s or more, or when it holds more than ten
                                    ' seconds' worth of records. Example: a 2 s rate gives a
                                    ' threshold of 5, so 6 buffered records are sent while 5 wait.
                                    If (ImmediateWrite = True) Or (m_LoggingRate >= 10) Or (m_NumberOfContinuousValues > (10 / m_LoggingRate)) Then

                                        OASDataLog.m_LastProcessDataChangeValuesStep = 28


                                        SendLogData(CurrentTime, m_NumberOfEventDrivenRowsPerEvent, m_NumberOfEventDrivenColumnsPerEvent, m_LoggingType, ImmediateWrite, False, m_LoggingActive)

                                    End If

                                    OASDataLog.m_LastProcessDataChangeValuesStep = 29
                                Else


                                    ' When logging is inactive, buffered records are discarded.
                                    ' The update queue and update flag are reset, and continuous
                                    ' or snapshot buffers shrink back to the header plus one empty
                                    ' record.
                                    OASDataLog.m_LastProcessDataChangeValuesStep = 2701
                                    If m_UseUpdateQueue Then

                                        SyncLock (m_UpdateQueue)
                                            m_UpdateQueue = New ConcurrentQueue(Of Object)
                                        End SyncLock

                                    End If
                                    OASDataLog.m_LastProcessDataChangeValuesStep = 2702

                                    m_AtLeaseOneRecordContainsUpdate = False
                                    If m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow Or m_LoggingType = LoggingTypeTypes.Snapshot Then
                                        OASDataLog.m_LastProcessDataChangeValuesStep = 2703
                                        m_NumberOfContinuousValues = 0
                                        ' The size is the header entries plus one record. Example:
                                        ' 5 header entries, 3 columns and 2 rows give an upper
                                        ' bound of 5 - 1 + 8 = 12, so 13 elements.
                                        ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows - 1 + (m_NumberOfEventDrivenColumnsPerEvent + 1) * m_NumberOfEventDrivenRowsPerEvent)
                                        ' Header values written on every reset: 1,
                                        ' m_MatchingIndex, 1, the record count (0 here) and the
                                        ' number of columns per event row.
                                        m_DataToWriteArray(0) = 1
                                        m_DataToWriteArray(1) = m_MatchingIndex
                                        m_DataToWriteArray(2) = 1
                                        m_DataToWriteArray(3) = 0
                                        m_DataToWriteArray(4) = m_NumberOfEventDrivenColumnsPerEvent
                                    End If
                                    If m_LoggingType = LoggingTypeTypes.DataChangeNarrow Or m_LoggingType = LoggingTypeTypes.Merlin Then
                                        ReDim m_DataToWriteArray(-1)
                                    End If

                                End If


                            End If

                        End If

                        ' Latch for error 9: after a failed batch, the next batch that completes
                        ' logs OK once and clears the flag.
                        If Me.m_SystemErrorProcess9 = True Then
                            m_SystemErrorProcess9 = False
                            OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 009", 9, "ClassDBRuntime: ProcessDataChangeValues: Logging updating values: Logging Group: " & m_Name & " OK", False, False, "")
                        End If

                    Catch ex As Exception
                        ' A failure anywhere in the batch is logged as error 9. Items already
                        ' dequeued in this call are not put back.
                        OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 009", 9, "ClassDBRuntime: ProcessDataChangeValues: Logging Failure in updating values: Logging Group: " & m_Name & " Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                        m_SystemErrorProcess9 = True
                    End Try

                    NumberOfElements = 0

                End If


                OASDataLog.m_LastProcessDataChangeValuesStep = 1518

                ' Still in the wide branch, this runs whether or not any changes were processed
                ' above.
                If (m_LoggingActive = True) Or (m_RuntimeHasBeenStartAtLeastOnce = True And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then

                    ' A SpecificTimeOfDay group writes its row as it now stands, built from values
                    ' placed by earlier changes, whenever LogTimeOfDay is set. The row is not
                    ' cleared afterwards, so the next scheduled write starts from the same values.
                    If m_LoggingType = LoggingTypeTypes.SpecificTimeOfDay Then 'added on 3/10/2009 bug fix, so that continuous write triggers immediately
                        OASDataLog.m_LastProcessDataChangeValuesStep = 30
                        If LogTimeOfDay = True Then

                            Dim DoSend As Boolean = True

                            ' Same null rule as the other row writes: any Nothing slot cancels
                            ' this scheduled record.
                            If m_DisableLoggingNullValues = True Then

                                For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                    If m_DataToWriteRow(k) Is Nothing Then
                                        DoSend = False
                                        Exit For
                                    End If

                                Next

                            End If


                            If DoSend = True Then

                                'This code does not apply to delimited files.  Requires Count of elements in the log file
                                For k = 0 To m_DataToWriteRow.GetLength(0) - 1

                                    m_DataToWriteQueue.Enqueue(m_DataToWriteRow(k))

                                Next

                                m_DataToWriteRowCount += 1

                                If (m_UpdateWithQueryString = True) And (m_StoredProcedureLogging = False) Then
                                    m_AtLeaseOneRecordContainsUpdate = True
                                End If

                                If m_UseUpdateQueue Then

                                    SyncLock (m_UpdateQueue)
                                        For k = 0 To m_NumberOfEventDrivenRowsPerEvent - 1
                                            m_UpdateQueue.Enqueue(New ClassUpdateQuery((Me.m_UpdateWithQueryString = True And m_StoredProcedureLogging = False), m_InsertIfQueryRecordsDoNotExist, Me.m_QueryStringToUse))
                                        Next

                                    End SyncLock

                                End If
                                ' The scheduled record is queued with its update entries and sent
                                ' at once.
                                PutQueueIntoWriteArrayAndSend(CurrentTime, m_LoggingActive)
                            End If


                        End If
                    End If


                Else 'data change, snapshot, event driven, or event driven narrow

                    ' When logging is inactive, update entries are dropped and continuous or
                    ' snapshot buffers are reset to one empty record. m_DataToWriteQueue is not
                    ' cleared in this branch.
                    OASDataLog.m_LastProcessDataChangeValuesStep = 31

                    If m_UseUpdateQueue Then

                        SyncLock (m_UpdateQueue)
                            m_UpdateQueue = New ConcurrentQueue(Of Object)
                        End SyncLock

                    End If
                    m_AtLeaseOneRecordContainsUpdate = False
                    If m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow Or m_LoggingType = LoggingTypeTypes.Snapshot Then
                        m_NumberOfContinuousValues = 0
                        ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows - 1 + (m_NumberOfEventDrivenColumnsPerEvent + 1) * m_NumberOfEventDrivenRowsPerEvent)
                        m_DataToWriteArray(0) = 1
                        m_DataToWriteArray(1) = m_MatchingIndex
                        m_DataToWriteArray(2) = 1
                        m_DataToWriteArray(3) = 0
                        m_DataToWriteArray(4) = m_NumberOfEventDrivenColumnsPerEvent
                    End If
                End If

            Else 'We are doing Narrow format

                Dim NumberOfElements As Integer
                OASDataLog.m_LastProcessDataChangeValuesStep = 32

                ' Narrow layouts have no time-of-day behaviour, so an empty queue ends the call
                ' below.
                NumberOfElements = m_DataChangeQueue.Count

                If NumberOfElements < 1 Then
                    Exit Sub
                End If

                Dim NumberOfCols As Integer
                Dim NumberOfRowsPerEvent As Integer
                Dim DataToWrite As ClassClientTagData

                If NumberOfElements > 0 Then
                    Try

                        Dim TempNumberOfElements As Integer = NumberOfElements

                        ' Merlin records have 7 value slots and DataChangeNarrow records have 2.
                        ' Each is preceded by a timestamp slot, and each change is its own one-row
                        ' record.
                        If m_LoggingType = LoggingTypeTypes.Merlin Then
                            NumberOfCols = 7
                        Else
                            NumberOfCols = 2
                        End If
                        NumberOfRowsPerEvent = 1
                        ' The array is rebuilt on every call to hold exactly this batch. Example:
                        ' 5 header entries and 3 DataChangeNarrow changes give 5 + 3 * 3 = 14
                        ' elements, with change 2 starting at 11.
                        ReDim Me.m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + (1 + NumberOfCols) * TempNumberOfElements - 1)
                        For i = 0 To NumberOfElements - 1

                            Dim obj As Object = Nothing
                            Me.m_DataChangeQueue.TryDequeue(obj)
                            DataToWrite = CType(obj, ClassClientTagData)
                            ' Query-string capture works as in the wide paths. Because it happens
                            ' before this item's update entry is created, the entry already
                            ' carries the new query.
                            If m_TagForQueryString = DataToWrite.TagName And m_UseTagValueForQueryString Then
                                If DataToWrite.Quality = True Then
                                    Try
                                        m_QueryStringToUse = DataToWrite.Value
                                    Catch
                                        m_QueryStringToUse = "?????"
                                    End Try
                                Else
                                    m_QueryStringToUse = "?????"
                                End If

                            End If

                            ' Each change adds exactly one update entry, because each change
                            ' becomes exactly one record.
                            If (m_UpdateWithQueryString = True) And (m_StoredProcedureLogging = False) Then
                                m_AtLeaseOneRecordContainsUpdate = True
                            End If

                            If m_UseUpdateQueue Then

                                SyncLock (m_UpdateQueue)
                                    m_UpdateQueue.Enqueue(New ClassUpdateQuery((Me.m_UpdateWithQueryString = True And m_StoredProcedureLogging = False), m_InsertIfQueryRecordsDoNotExist, Me.m_QueryStringToUse))
                                End SyncLock

                            End If

                            ' Each record begins with the source timestamp, then the tag name and
                            ' raw value. Unlike the wide layouts, bad-quality values are written
                            ' as received rather than as Nothing.
                            m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1)) = DataToWrite.TimeStamp
                            m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 1) = DataToWrite.TagName
                            m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 2) = DataToWrite.Value

                            If m_LoggingType = LoggingTypeTypes.Merlin Then
                                ' Merlin adds a fixed text, the time of writing, False, the
                                ' negation of Quality and the OPC quality code.
                                m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 3) = "OPCDirect"
                                ' The write time is UTC when the group converts to UTC and local
                                ' when it converts to local. Otherwise it follows the global
                                ' TimeStampIsUTC setting. The group settings are checked first, so
                                ' UTC wins if both are set.
                                If (Me.m_ConvertTimestampsToUTC = True) Then
                                    m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 4) = Date.UtcNow
                                ElseIf (Me.m_ConvertTimestampsToLocalTime = True) Then
                                    m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 4) = Date.Now
                                ElseIf ModuleCommon.TimeStampIsUTC = True Then
                                    m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 4) = Date.UtcNow
                                Else
                                    m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 4) = Date.Now
                                End If
                                m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 5) = False
                                m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 6) = Not DataToWrite.Quality
                                m_DataToWriteArray(Me.m_NumberOfWriteHeaderRows + i * (NumberOfCols + 1) + 7) = DataToWrite.OPCQuality
                            End If

                        Next

                        ' Header values: 1, m_MatchingIndex, 1, the record count and the value
                        ' columns per record, counted without the timestamp slot.
                        m_DataToWriteArray(0) = 1
                        m_DataToWriteArray(1) = m_MatchingIndex
                        m_DataToWriteArray(2) = 1
                        m_DataToWriteArray(3) = TempNumberOfElements * NumberOfRowsPerEvent
                        m_DataToWriteArray(4) = NumberOfCols

                    Catch ex As Exception
                        ' A failure stops filling the array and is recorded only by the step
                        ' marker. The partly filled array is still sent below when logging is
                        ' active.
                        OASDataLog.m_LastProcessDataChangeValuesStep = 33
                    End Try
                    NumberOfElements = 0
                End If

                OASDataLog.m_LastProcessDataChangeValuesStep = 34

                If (m_LoggingActive = True) Or (m_RuntimeHasBeenStartAtLeastOnce = True And (m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow)) Then

                    ' SendLogData receives one row per record and the narrow column count instead
                    ' of the group's event layout.
                    SendLogData(CurrentTime, NumberOfRowsPerEvent, NumberOfCols, m_LoggingType, True, False, m_LoggingActive)

                Else

                    ' When logging is inactive, pending output is discarded. For these layouts the
                    ' array is emptied rather than reset to a header.
                    If m_UseUpdateQueue Then

                        SyncLock (m_UpdateQueue)
                            m_UpdateQueue = New ConcurrentQueue(Of Object)
                        End SyncLock

                    End If

                    m_AtLeaseOneRecordContainsUpdate = False
                    If m_LoggingType = LoggingTypeTypes.Continuous Or m_LoggingType = LoggingTypeTypes.ContinuousNarrow Or m_LoggingType = LoggingTypeTypes.Snapshot Then
                        m_NumberOfContinuousValues = 0
                        ReDim m_DataToWriteArray(m_NumberOfWriteHeaderRows - 1 + (m_NumberOfEventDrivenColumnsPerEvent + 1) * m_NumberOfEventDrivenRowsPerEvent)
                        m_DataToWriteArray(0) = 1
                        m_DataToWriteArray(1) = m_MatchingIndex
                        m_DataToWriteArray(2) = 1
                        m_DataToWriteArray(3) = 0
                        m_DataToWriteArray(4) = m_NumberOfEventDrivenColumnsPerEvent
                    End If
                    If m_LoggingType = LoggingTypeTypes.DataChangeNarrow Or m_LoggingType = LoggingTypeTypes.Merlin Then
                        'means we haven't started logging yet.
                        ReDim Me.m_DataToWriteArray(-1)
                    End If
                    ' Only the narrow branch also replaces m_SnapshotQueue when inactive.
                    m_SnapshotQueue = New ConcurrentQueue(Of Object)
                End If

                OASDataLog.m_LastProcessDataChangeValuesStep = 35
            End If

            ' Latch for error 10: after a failed call, the next call that completes logs OK once
            ' and clears the flag.
            If m_SystemErrorProcess10 = True Then
                m_SystemErrorProcess10 = False
                OASLogs.LogSystemError(0, False, "DataLog", m_Name, "Process - 010", 10, "ClassDBRuntime: ProcessDataChangeValues: Main OK", False, False, "")
            End If


        Catch ex As Exception
            ' Any exception that escapes the inner handlers is logged as error 10. Queue items
            ' already dequeued in this call are not restored.
            OASLogs.LogSystemErrorWithStack(0, True, "DataLog", m_Name, "Process - 010", 10, "ClassDBRuntime: ProcessDataChangeValues: Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
            m_SystemErrorProcess10 = True

        End Try

    End Sub
End Class
