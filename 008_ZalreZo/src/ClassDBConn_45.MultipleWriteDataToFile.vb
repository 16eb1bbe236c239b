' Takes one batch of logged rows packed into a flat object array and checks its header. It turns
' the batch into a list of table columns plus one value list per row, and passes both in a single
' InsertManyRecords call to the connection object found in DatabaseConnectionsHastable_45 for this
' group. Rows are read from just after FailureRowIndex onward, so a caller can resume a batch past
' a row that already failed. After a successful insert it copies per-field timestamps into
' m_LastLoggedDateTime, which the next call's duplicate-time check reads, clears system error
' flags raised by earlier failures, and may purge old rows and set the confirmation tag. The
' result is 0 for a completed write or when closing, 5 for a schema change during the bulk insert,
' 6 for some insert failures when m_WriteSingleAfterMultipleWriteFail is off, and 1 for other
' failures.
Imports ZalreZo.ClassOASProperties
Imports System.IO
Imports Newtonsoft.Json
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Net.Sockets
Imports System.Net.Security
Imports ZalreZo.ModuleOPCSystems_45
Imports BrilaRel
Imports BrateRa
Imports Confluent.SchemaRegistry
Imports System.CodeDom.Compiler

Partial Class ClassDBConn_45
    Inherits ClassEnumerations_45

    ''' <summary>
    ''' Slots 0 to 4 of valuesArray hold the header. From m_NumberOfWriteHeaderRows onward, each row
    ''' takes field count + 1 slots: its timestamp first, then one slot per field. For example, with
    ''' m_NumberOfWriteHeaderRows of 5 and 3 fields, row 2's time is at 5 + 2*4 = 13 and its values
    ''' are at 14, 15 and 16. LastSuccessRowIndexOnFailure is set only once the insert has gone
    ''' through.
    ''' </summary>
    Private Function MultipleWriteDataToFile(ByVal valuesArray As Object(), ByVal FailureRowIndex As Integer, ByRef LastSuccessRowIndexOnFailure As Integer, ByVal UseUniqueDateTime As Boolean, ByVal localHigestTransactionID As Integer) As Integer
        Dim LocalTransID As Integer
        Dim dataLogOverrideProcessingInProgress As Boolean
        Dim dataLogOverridePassThrough As Boolean
        Dim LastError As String = ""
        Dim valuesNumberOfValueRecords As Integer
        Dim valueRecordHeaderIDValue As Integer
        Dim tagForErrorsFirstWrite As Boolean
        Dim tagValue As Object
        Dim rowErrorFound As Boolean
        Dim valuesDateTime As Date
        Dim writtenValue As Boolean
        Dim readValueRowIndex As Integer
        Dim writeColumnNumber As Integer
        Dim OneRowErrorFound As Boolean
        Dim OneRowErrorValue As String
        Dim sb As StringBuilder
        Dim sbFull As StringBuilder
        Dim NumberOfDBFields As Integer
        Dim tempFieldName As String
        Dim localFields() As ClassDBField_45
        Dim dbColumns As List(Of TableColumn)
        Dim SOValues As List(Of List(Of Object))
        Dim sqlValuesObjectRow As List(Of Object)

        Dim LocalLastLoggedDateTime() As Date
        Dim OutOfOrderDataDetcted As Boolean
        Dim TransientDevice As Boolean
        Dim changeDBTableStructure As Boolean
        Dim tFieldDataType As ClassOASProperties.DataTypeDBTypes
        Dim valuesDateTime_MS As Date
        Dim valuesMilliseconds As Long
        Dim valuesMicroseconds As Long
        Dim valuesNanoseconds As Long
        Dim TimespanAfterPrimaryWrite As TimeSpan
        Dim dt As Date
        Dim StartLoggingDate As New DateTime
        Dim varEndtDateTime As New DateTime
        Dim BeforeBankTransfer As Date
        Dim WriteTimeAfterBankTransfer As TimeSpan
        Dim NewDataTable As System.Data.DataTable
        Dim afterbulkCopy As TimeSpan
        Dim retVal As Boolean
        Dim CheckingTime As System.DateTime
        Dim BeforeLog As System.DateTime = System.DateTime.Now


        '****Related LocalHistorianTag - begin
        Dim intLastSuccessLoggedDateTimeVariantSize As Integer
        Dim LocalHistorianDateTimeValue As DateTime
        Dim LocalHistorianIntegerValue As Integer
        Dim LocalHistorianSingleValue As Single
        Dim LocalHistorianDoubleValue As Double
        Dim LocalHistorianBooleanValue As Boolean
        Dim LocalHistorianByteValue As Byte
        Dim LocalHistorianStringValue As String
        Dim valuesAlarm As ClassAlarmToProcess

        Dim writingWideRowsFCNI As Boolean
        Dim readFieldFromColumnIndex As Integer
        Dim writeFieldToColumnIndex As Integer


        Dim DBErrorString As String = ""

        Dim valueBoolean As Boolean
        Dim valueByte As Byte
        Dim valueDateTime As DateTime
        Dim valueDouble As Double
        Dim valueFloat As Single
        Dim valueShort As Short
        Dim valueString As String
        Dim valueLongInteger As Long
        Dim valueInteger As Int32

        Dim successLoggedDateTimeVariant() As Date
        Dim writtenRowToStagingFile As Boolean
        Dim writtenRowToServer As Boolean
        Dim hasBlock As Boolean
        Dim numberOfRowsToSave As Integer

        Dim lastLoggedDateTime As String
        Dim lastLoggedDateTimeDate As Date
        Dim TimeToChangeNewFileName As Boolean
        Dim dataFile As FileStream
        Dim dataWriter As StreamWriter
        Dim writeSingleAfterMultipleWriteFail As Boolean


        Dim stagingFileSize As Long
        Dim localWriteLogTransactionsStagingFile As Boolean

        Dim ColumnsString As String
        Dim FullColumnsString As String
        Dim CreateTableString As String

        Dim BeforeMultipleWrite As Date
        '*** Multiple Write Changes
        Dim MultipleWriteBulkInsertTime As TimeSpan
        Dim TimerMultipleWriteBulkInsertStartDateTime As Date
        Dim AfterMultipleWrite As TimeSpan

        ' The parameter is ByVal, so this increment stays local. When transaction IDs are enabled,
        ' the first row written gets the passed-in ID plus one and each later row one more; with
        ' 100 passed in and three rows, the rows get 101, 102 and 103.
        localHigestTransactionID += 1
        ' This is the placeholder stored for a field with no value: the text "null" for these two
        ' providers and an empty string for all others.
        If m_Provider = DBProviderTypes_45.PostgreSQL Or m_Provider = DBProviderTypes_45.InfluxDB Then
            DBErrorString = "null"
        End If
        ' Narrow structures never get the duplicate-time check, whatever the caller asked for.
        If UseUniqueDateTime AndAlso (Me.m_LoggingType = LoggingTypeTypes_45.ContinuousNarrow Or Me.m_LoggingType = LoggingTypeTypes_45.DataChangeNarrow Or Me.m_LoggingType = LoggingTypeTypes_45.EventDrivenNarrow) Then
            UseUniqueDateTime = False
        End If

        Try
            ' When the group is closing, nothing is read or written and 0 is returned, the same
            ' code a completed write returns.
            If Me.FlagForClosing Then
                Return 0
            End If
            '****Declarations - end
            m_WriteExecutionCount += 1
            LocalTransID = localHigestTransactionID
            OneRowErrorFound = False
            rowErrorFound = False
            OneRowErrorValue = ""
            writtenValue = False
            LastError = ""
            valuesNumberOfValueRecords = CInt(valuesArray(0))
            valueRecordHeaderIDValue = CInt(valuesArray(1))
            Dim valuesNumberOfSuccess As Integer = CInt(valuesArray(2))
            Dim valuesNumberOfValues As Integer = CInt(valuesArray(3))
            Dim valuesNumberOfDBFields As Integer = CInt(valuesArray(4))
            ' The batch is usable only if slot 2 equals 1, slot 3 reports at least one row, and
            ' slot 4 matches the configured m_Fields length.
            If valuesNumberOfSuccess <> 1 Then
                rowErrorFound = True
            End If
            If valuesNumberOfValues < 1 Then
                rowErrorFound = True
            End If
            If valuesNumberOfDBFields <> Me.m_Fields.GetLength(0) Then
                rowErrorFound = True
            End If
            ' A bad header does not end the call. The row count is forced to 0, so no rows are
            ' built, InsertManyRecords is still called with an empty value list, and
            ' LastSuccessRowIndexOnFailure ends up as -1 if that insert succeeds.
            If rowErrorFound Then
                valuesNumberOfValues = 0
            End If
            ' Transaction logging is written only when no group filter is set or the filter names
            ' this group; the same test guards every LogCustomString call below.
            If m_LogTransactionsDataLog Then
                If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                    LogCustomString(Me.m_DBName, "ClassDBConn:MultipleWriteDataToFile Number of Values " & valuesNumberOfValues.ToString, Nothing)
                End If
            End If


            writingWideRowsFCNI = False

            OutOfOrderDataDetcted = False
            TransientDevice = False

            writeColumnNumber = 0
            Dim colNameSuffix As String = ""

            sb = New StringBuilder
            sbFull = New StringBuilder

            dbColumns = New List(Of TableColumn)
            SOValues = New List(Of List(Of Object))
            ' The row buffer of the connection object currently held is cleared before the
            ' reference is refreshed from the shared table. If localNoSQLDatabaseConnection is
            ' Nothing here, the call throws and the outer handler returns 1.
            Me.localNoSQLDatabaseConnection.DBInsertRow.Clear()

            ' The connection object for this group is looked up by m_DBConnectionNumber; when the
            ' table has no entry, the object already held is kept.
            If ModuleOPCSystems_45.DatabaseConnectionsHastable_45.Item(m_DBConnectionNumber) IsNot Nothing Then
                Me.localNoSQLDatabaseConnection = CType(ModuleOPCSystems_45.DatabaseConnectionsHastable_45.Item(m_DBConnectionNumber), ClassNoSQLDatabaseConnection_45)
            End If
            ' MongoDB keeps its existing DBTable; every other provider gets a fresh, empty
            ' DataTable named after the target table on each call.
            If Me.SetDBProvider.Equals(DBProviderTypes_45.MongoDB) Then
            Else
                Me.localNoSQLDatabaseConnection.DBTable = New DataTable
                Me.localNoSQLDatabaseConnection.DBTable.TableName = Me.SetTableName
            End If

            ' There is one slot per field for the time of the last row carrying a value for that
            ' field, and an entry stays at Date.MinValue until such a value is seen. A field count
            ' of 0 gives an empty array.
            ReDim successLoggedDateTimeVariant(valuesNumberOfDBFields - 1)

            '*** Multiple Write Changes - Add Millisecond or Microsecond Logging
            If Me.m_EnableTransactionIDProcessing Then
                ' The fixed columns are added in this order: transaction ID, date and time,
                ' millisecond, microsecond, nanosecond, then LogGroup for InfluxDBv2. Each row
                ' below appends its values under the same conditions and in the same order, so
                ' both places must change together or values land in the wrong columns.
                dbColumns.Add(New TableColumn("DBTransactionID", "DBTransactionID", ClassOASProperties.DataTypeDBTypes.LongInteger, m_UsePrimaryIndex, Nothing))
            End If

            If m_UseDateAndTimeField Then
                dbColumns.Add(New TableColumn(Me.m_CompleteFieldNames.Item(Me.m_DateTimeFieldName), Me.m_DateTimeFieldName, DataTypeDBTypes.DateTimeData, m_UsePrimaryIndex, Nothing))
            End If
            If Me.m_UseMilliSecondFieldName Then
                dbColumns.Add(New TableColumn(Me.m_CompleteFieldNames.Item(Me.m_MilliSecondFieldName), Me.m_MilliSecondFieldName, DataTypeDBTypes.LongInteger, m_UsePrimaryIndex, Nothing))
            End If
            If Me.m_UseMicroSecondFieldName Then
                dbColumns.Add(New TableColumn(Me.m_CompleteFieldNames.Item(Me.m_MicroSecondFieldName), Me.m_MicroSecondFieldName, DataTypeDBTypes.LongInteger, m_UsePrimaryIndex, Nothing))
            End If
            If Me.m_UseNanoSecondFieldName Then
                dbColumns.Add(New TableColumn(Me.m_CompleteFieldNames.Item(Me.m_NanoSecondFieldName), Me.m_NanoSecondFieldName, DataTypeDBTypes.LongInteger, m_UsePrimaryIndex, Nothing))
            End If
            If Me.SetDBProvider = DBProviderTypes_45.InfluxDBv2 Then
                dbColumns.Add(New TableColumn("LogGroup", "LogGroup", DataTypeDBTypes.StringData, m_UsePrimaryIndex, Nothing))
            End If

            tempFieldName = ""
            tagForErrorsFirstWrite = True
            ' One column is added per configured field, named through m_CompleteFieldNames and
            ' typed from the field's DataType. Only the first field of a narrow logging type is
            ' marked primary; the fixed columns above take m_UsePrimaryIndex instead.
            For writeColumnNumber = 0 To valuesNumberOfDBFields - 1
                tFieldDataType = Nothing
                localFields = Me.m_Fields
                tempFieldName = localFields(writeColumnNumber).DBFieldName
                colNameSuffix = ""
                Dim PrimaryColumn As Boolean = False
                If writeColumnNumber = 0 Then 'This determines the primary key if this is a narrow structure
                    If Me.m_LoggingType = LoggingTypeTypes_45.ContinuousNarrow Or Me.m_LoggingType = LoggingTypeTypes_45.DataChangeNarrow Or Me.m_LoggingType = LoggingTypeTypes_45.EventDrivenNarrow Then
                        PrimaryColumn = True
                    End If
                End If
                dbColumns.Add(New TableColumn(Me.m_CompleteFieldNames.Item(tempFieldName), tempFieldName, localFields(writeColumnNumber).DataType, PrimaryColumn, Nothing))

            Next


            ' A Boolean-null error raised by an earlier call is cleared at the start of each call.
            ' It is raised again below if this batch also holds a null Boolean for InfluxDB, so
            ' the error stays shown only while consecutive batches keep containing such values.
            If Me.m_SystemErrorWrite46 Then
                Me.m_SystemErrorWrite46 = False
                LogSystemError(0, False, "DataLog", SetName, "Write - InfluxDB", 46, "InfluxDB does not allow null values for Booleans.", False, False, "")
            End If


            ' Rows up to and including FailureRowIndex are skipped: passing -1 processes every
            ' row, and passing 3 starts at row 4. rowErrorFound is reset for each row, so a
            ' rejection affects only that row.
            For valueRowIndex As Integer = 0 To valuesNumberOfValues - 1
                sqlValuesObjectRow = Nothing
                If valueRowIndex > FailureRowIndex Then
                    rowErrorFound = False

                    If rowErrorFound = False Then
                        ' The row's timestamp is its first slot; the field values follow in the
                        ' next valuesNumberOfDBFields slots.
                        valuesDateTime = CDate(valuesArray(Me.m_NumberOfWriteHeaderRows + (valueRowIndex * (valuesNumberOfDBFields + 1)) + 0))
                        If Me.m_UseMilliSecondFieldName Or Me.m_UseMicroSecondFieldName Or Me.m_UseNanoSecondFieldName Then
                            ' DateTime ticks are 100-nanosecond units. For a time whose ticks end
                            ' in 1234567, ticks Mod 10 is 7, (4567 - 7) / 10 gives 456
                            ' microseconds, Millisecond is 123, and 7 * 100 gives 700 nanoseconds.
                            valuesNanoseconds = valuesDateTime.Ticks Mod 10
                            valuesMicroseconds = CLng((valuesDateTime.Ticks Mod 10000 - valuesNanoseconds) / 10)
                            valuesMilliseconds = valuesDateTime.Millisecond
                            valuesNanoseconds = valuesNanoseconds * 100
                            ' When RowTimeKeepsMilliseconds is off, the millisecond count is
                            ' subtracted from the time sent to the date and time column. For
                            ' example, 12:00:00.123 becomes 12:00:00 plus any sub-millisecond
                            ' ticks, and the separate millisecond column carries the 123.
                            If RowTimeKeepsMilliseconds Then
                                valuesDateTime_MS = valuesDateTime
                            Else
                                valuesDateTime_MS = valuesDateTime.AddMilliseconds(-1 * valuesMilliseconds)
                            End If
                        Else
                            valuesDateTime_MS = valuesDateTime
                        End If

                        '*************** Verifying Not Out Of Order - Begin


                        If UseUniqueDateTime Then
                            ' The row is kept if its time differs from at least one field's
                            ' m_LastLoggedDateTime entry. It is rejected only when every entry
                            ' equals this row's time, which is also the outcome when
                            ' m_LastLoggedDateTime is empty. The comparison uses the full
                            ' valuesDateTime, not the trimmed valuesDateTime_MS.
                            OutOfOrderDataDetcted = False
                            For readValueRowIndex = 0 To m_LastLoggedDateTime.GetLength(0) - 1
                                If Date.Compare(m_LastLoggedDateTime(readValueRowIndex), valuesDateTime) <> 0 Then
                                    OutOfOrderDataDetcted = True
                                    Exit For
                                End If
                            Next
                            If OutOfOrderDataDetcted = False Then
                                If m_LogTransactionsDataLog Then
                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        LogCustomString(Me.m_DBName, "No Unique Date And Time Found valuesDateTime_MS: " & ModuleCommon_Utils.AddHoursToDate(valuesDateTime, Me.m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff"), Nothing)
                                    End If
                                End If
                                ' A rejected row is dropped from the batch without an error: it
                                ' adds nothing to SOValues, and the call can still return 0.
                                rowErrorFound = True
                            End If
                        End If
                    End If
                    If rowErrorFound = False Then

                        ' writtenRowToServer starts True, and only the InfluxDB Boolean-null case
                        ' below clears it, which keeps the row out of SOValues.
                        sqlValuesObjectRow = New List(Of Object)
                        writtenRowToServer = True
                        Try

                            If m_EnableTransactionIDProcessing Then
                                ' The ID is also stored in
                                ' m_LastMultipleWriteDataToFileTransactionID. After the loop, that
                                ' field holds the ID of the last row built, even if the insert
                                ' later fails.
                                sqlValuesObjectRow.Add(localHigestTransactionID)
                                m_LastMultipleWriteDataToFileTransactionID = localHigestTransactionID
                                localHigestTransactionID += 1
                            End If


                            If Me.m_UseDateAndTimeField Then
                                ' The time is shifted by m_TimeStampOffsetHours and passed as text
                                ' rather than as a Date. Its seven fractional digits carry
                                ' precision down to the 100-nanosecond tick.
                                sqlValuesObjectRow.Add(Convert.ToDateTime(ModuleCommon_Utils.AddHoursToDate(valuesDateTime_MS, m_TimeStampOffsetHours)).ToString(SQLDateFormat & ".fffffff"))
                                If OASLogs.m_LogTransactionsDataLog Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        sb.Append(CSVDelimiter & ModuleCommon_Utils.AddHoursToDate(valuesDateTime_MS, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fffffff"))
                                    End If
                                End If
                            End If


                            ' The millisecond, microsecond and nanosecond parts go in as text,
                            ' each in its own column: 123, 456 and 700 in the example above.
                            If Me.m_UseMilliSecondFieldName Then
                                sqlValuesObjectRow.Add(valuesMilliseconds.ToString)
                                If OASLogs.m_LogTransactionsDataLog Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        sb.Append(CSVDelimiter & valuesMilliseconds.ToString)
                                    End If
                                End If
                            End If

                            If Me.m_UseMicroSecondFieldName Then
                                sqlValuesObjectRow.Add(valuesMicroseconds.ToString)
                                If OASLogs.m_LogTransactionsDataLog Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        sb.Append(CSVDelimiter & valuesMicroseconds.ToString)
                                    End If
                                End If
                            End If

                            If Me.m_UseNanoSecondFieldName Then
                                sqlValuesObjectRow.Add(valuesNanoseconds.ToString)
                                If OASLogs.m_LogTransactionsDataLog Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        sb.Append(CSVDelimiter & valuesNanoseconds.ToString)
                                    End If
                                End If
                            End If
                            ' Every row of an InfluxDBv2 batch carries the group name in the
                            ' LogGroup column.
                            If Me.SetDBProvider = DBProviderTypes_45.InfluxDBv2 Then
                                sqlValuesObjectRow.Add(Me.GroupNameForInfluxDBV2)
                                If OASLogs.m_LogTransactionsDataLog Then
                                    If OASLogs.m_LogTransactionsDataLog_Group = "" OrElse OASLogs.m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                        sb.Append(CSVDelimiter & valuesNanoseconds.ToString)
                                    End If
                                End If

                            End If

                            ' Field values are appended in field order after the fixed values;
                            ' both indexes equal the loop counter here.
                            For writeColumnNumber = 0 To valuesNumberOfDBFields - 1
                                localFields = Me.m_Fields
                                '*********** Wide and Narrow Read and Write Changes - Begin
                                readFieldFromColumnIndex = writeColumnNumber
                                writeFieldToColumnIndex = writeColumnNumber

                                '*********** Wide and Narrow Read and Write Changes - End

                                If valuesArray(Me.m_NumberOfWriteHeaderRows + (valueRowIndex * (valuesNumberOfDBFields + 1)) + writeFieldToColumnIndex + 1) Is Nothing Then
                                    ' InfluxDB cannot store a null Boolean, so such a row is
                                    ' abandoned at this field and its partly built list is
                                    ' discarded. The error is logged only when
                                    ' m_SystemErrorWrite46 is not already set, so at most once per
                                    ' call.
                                    If localFields(writeColumnNumber).DataType = DataTypeDBTypes.BooleanData AndAlso Me.SetDBProvider = DBProviderTypes_45.InfluxDB Then
                                        If Not m_SystemErrorWrite46 Then
                                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - InfluxDB", 46, "InfluxDB does not allow null values for Booleans, record was rejected.", False, False, "", New System.Diagnostics.StackFrame(0, True))
                                            Me.m_SystemErrorWrite46 = True
                                            Me.m_NeedsClearTableSystemErrors = True
                                        End If
                                        writtenRowToServer = False
                                        Exit For
                                    Else
                                        ' Any other missing value becomes the provider's
                                        ' placeholder from DBErrorString, which keeps the row's
                                        ' value count equal to the column count.
                                        sqlValuesObjectRow.Add(DBErrorString)
                                        ' The error tag gets 16 at most once per call, and only
                                        ' when confirmation is not already given at buffer time.
                                        If m_UseTagValueForErrors And m_TagForErrors <> "" And m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                                            If tagForErrorsFirstWrite = True Then
                                                tagForErrorsFirstWrite = False
                                                OASWriteTagValues.AddWriteValue(m_TagForErrors, 16) 'Error When Reading Value
                                                If m_LogTransactionsDataLog Then
                                                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                                        LogCustomString(Me.m_DBName, "****** Error Tag set to 16", Nothing)
                                                    End If
                                                End If
                                            End If
                                        End If
                                        If m_LogTransactionsDataLog Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                                sb.Append(",NULL")
                                            End If
                                        End If
                                    End If

                                Else
                                    writeFieldToColumnIndex = writeColumnNumber

                                    ' A later row overwrites an earlier one, so each entry holds
                                    ' the time of the last row that had a value for that field. A
                                    ' field that is null in every row keeps Date's default of
                                    ' 1/1/0001, and that default is not copied into
                                    ' m_LastLoggedDateTime after a successful insert.
                                    successLoggedDateTimeVariant(writeFieldToColumnIndex) = CType(valuesDateTime, System.DateTime)

                                    TimeToChangeNewFileName = False

                                    Try


                                        tagValue = Nothing

                                        ' The value object is added as read; nothing in this
                                        ' method converts it to the field's DataType before
                                        ' InsertManyRecords gets it.
                                        tagValue = valuesArray(Me.m_NumberOfWriteHeaderRows + (valueRowIndex * (valuesNumberOfDBFields + 1)) + writeFieldToColumnIndex + 1)

                                        If tagValue IsNot Nothing Then
                                            sqlValuesObjectRow.Add(tagValue)
                                        End If

                                        If m_LogTransactionsDataLog Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                                Try
                                                    sb.Append(CSVDelimiter & LastError)
                                                Catch ex As Exception

                                                End Try
                                            End If
                                        End If

                                        If TimeToChangeNewFileName = False Then
                                            ' A field listed in
                                            ' m_SystemErrorMultipleWriteDataTypeErrorActiveList
                                            ' had a data type error in an earlier row or batch. A
                                            ' value that now passes clears that error once and
                                            ' removes the field from the list.
                                            If m_SystemErrorMultipleWriteDataTypeErrorActiveList.Count > 0 Then
                                                If m_SystemErrorMultipleWriteDataTypeErrorActiveList.ContainsKey(writeFieldToColumnIndex) = True Then
                                                    LogSystemError(0, False, "DataLog", SetName, "Multiple Write Data Type", writeFieldToColumnIndex, "ClassDBConn: MultipleWriteDataToFile: Value is valid in field number " & writeFieldToColumnIndex.ToString & " for Data Type " & localFields(writeFieldToColumnIndex).DataType.ToString & " in logging group " & Me.m_DBName, False, False, "")
                                                    m_SystemErrorMultipleWriteDataTypeErrorActiveList.Remove(writeFieldToColumnIndex)
                                                End If
                                            End If

                                        End If

                                    Catch exDataType As Exception

                                        ' On an exception, the placeholder stands in for the value
                                        ' and the row is still written. The field index goes into
                                        ' the active list, so a later value that passes can clear
                                        ' the error.
                                        sqlValuesObjectRow.Add(DBErrorString)
                                        If m_SystemErrorMultipleWriteDataTypeErrorActiveList.ContainsKey(writeFieldToColumnIndex) = False Then
                                            m_SystemErrorMultipleWriteDataTypeErrorActiveList.Add(writeFieldToColumnIndex, writeFieldToColumnIndex)
                                        End If
                                        LogSystemErrorWithStack(0, True, "DataLog", SetName, "Multiple Write Data Type", writeFieldToColumnIndex, "ClassDBConn: MultipleWriteDataToFile: Value in field number " & writeFieldToColumnIndex.ToString & " is invalid for Data Type " & localFields(writeFieldToColumnIndex).DataType.ToString & " in logging group " & Me.m_DBName, False, False, "", New System.Diagnostics.StackFrame(0, True))

                                        If m_LogTransactionsDataLog Then
                                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                                sb.Append(CSVDelimiter & "value is not in range of the data type")
                                            End If
                                        End If
                                    End Try
                                End If


                            Next

                            ' Only finished rows are queued; a row cut short by the InfluxDB
                            ' Boolean rule leaves nothing behind.
                            If writtenRowToServer Then
                                SOValues.Add(sqlValuesObjectRow)
                            End If

                            '*************** Writing Block - End
                            If m_SystemErrorWrite7 Then
                                ' Error 7 is cleared by the first row that builds without an
                                ' exception after an earlier row failed.
                                m_SystemErrorWrite7 = False
                                LogSystemError(0, False, "DataLog", SetName, "Write - 007", 7, "ClassDBConn: MultipleWriteDataToFile: OK for Individual DataRow: " & Me.m_DBName, False, False, "")
                            End If
                        Catch exSingleDataRow As Exception
                            ' Any exception while building a row ends the whole call with 1 before
                            ' InsertManyRecords runs. No row of this batch is sent, including
                            ' those already built.
                            LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 007", 7, "ClassDBConn: MultipleWriteDataToFile: Error for Individual DataRow: " & Me.m_DBName & " Exception: " & exSingleDataRow.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                            If m_LogTransactionsDataLog Then
                                If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                    LogCustomString(Me.m_DBName, exSingleDataRow, "")
                                End If
                            End If
                            m_SystemErrorWrite7 = True
                            If m_LogTransactionsDataLog Then
                                If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                    If m_UseMilliSecondFieldName Then
                                        LogCustomString(Me.m_DBName, "****** Multiple Write Failed for Individual DataRow: DateAndTime: " & ModuleCommon_Utils.AddHoursToDate(valuesDateTime_MS, m_TimeStampOffsetHours).ToString(SQLDateFormat) & "." & valuesMilliseconds.ToString, Nothing)
                                    Else
                                        LogCustomString(Me.m_DBName, "****** Multiple Write Failed for Individual DataRow: DateAndTime: " & ModuleCommon_Utils.AddHoursToDate(valuesDateTime_MS, m_TimeStampOffsetHours).ToString(SQLDateFormat & ".fff"), Nothing)
                                    End If
                                End If
                            End If


                            Return 1
                        End Try

                    End If

                End If

            Next


            If True Then
                Try

                    If m_LogTransactionsDataLog Then
                        If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                            LogCustomString(Me.m_DBName, "ClassDBConn:MultipleWriteDataToFile " & Me.m_Provider.ToString & " Before time in Milliseconds: " & System.DateTime.Now.Subtract(BeforeLog).TotalMilliseconds.ToString, Nothing)
                        End If

                    End If
                    ' MultipleWriteBulkInsertTime times the insert call alone, while BeforeLog
                    ' measures from the start of the method.
                    dt = DateTime.Now()
                    ' SetColumnIndexes receives the same column list that InsertManyRecords is
                    ' given, right before the insert.
                    Me.SetColumnIndexes(dbColumns)
                    ' All rows go in one call. A False result is handled as a failed batch, with
                    ' its text read from Last_InsertManyRecords_Error; an exception goes to the
                    ' Catch below.
                    Dim success As Boolean = localNoSQLDatabaseConnection.InsertManyRecords(dbColumns, SOValues)
                    MultipleWriteBulkInsertTime = System.DateTime.Now.Subtract(dt)

                    If Not success Then
                        If m_LogTransactionsDataLog Then
                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                LogCustomString(Me.m_DBName, "ClassDBConn:MultipleWriteDataToFile Error: " & localNoSQLDatabaseConnection.Last_InsertManyRecords_Error, Nothing)
                            End If
                        End If

                        LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 009", 9, "ClassDBConn: MultipleWriteDataToFile: Error In WriteToServer Try: " & Me.m_DBName & " Exception: " & localNoSQLDatabaseConnection.Last_InsertManyRecords_Error, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        Me.m_SystemErrorWrite9 = True
                        ' With m_DoNotBufferOnError set, the result is 6 unless
                        ' m_WriteSingleAfterMultipleWriteFail is on, in which case control falls
                        ' through to 1. Without it, the result is 6 only for a message containing
                        ' "too large or too small" or "42703:" while single writes are off;
                        ' anything else gives 1.
                        If Me.m_DoNotBufferOnError Then
                            If m_WriteSingleAfterMultipleWriteFail = True Then

                            Else
                                Return 6
                            End If
                        Else
                            ' And and AndAlso share one precedence level and evaluate left to
                            ' right, so the m_WriteSingleAfterMultipleWriteFail test applies to
                            ' both message checks.
                            If localNoSQLDatabaseConnection.Last_InsertManyRecords_Error IsNot Nothing AndAlso (localNoSQLDatabaseConnection.Last_InsertManyRecords_Error.Contains("too large or too small") Or localNoSQLDatabaseConnection.Last_InsertManyRecords_Error.Contains("42703:")) And Me.m_WriteSingleAfterMultipleWriteFail = False Then
                                Return 6
                            End If
                        End If
                        Return 1
                    End If

                    ' This is measured from BeforeLog, so the logged insert time also covers
                    ' building the rows.
                    WriteTimeAfterBankTransfer = System.DateTime.Now.Subtract(BeforeLog)

                    If m_LogTransactionsDataLog Then
                        If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                            LogCustomString(Me.m_DBName, "ClassDBConn:MultipleWriteDataToFile Number of records " & (valuesNumberOfValues).ToString & " insert time in Milliseconds: " & WriteTimeAfterBankTransfer.TotalMilliseconds.ToString, Nothing)
                        End If

                    End If
                    ' When m_LastAlarmState is set, a successful insert queues one "DB Logging
                    ' Started" alarm and resets the state. The alarm is stamped in UTC or local
                    ' time to match TimeStampIsUTC.
                    If Me.m_LastAlarmState Then
                        If TimeStampIsUTC Then
                            valuesAlarm = New ClassAlarmToProcess(Me.m_DBName & "_DataLogDB", "System", "DataLog", 0, Me.m_DBName & " DB Logging Started", False, 0, System.DateTime.UtcNow, 0, False, False)
                        Else
                            valuesAlarm = New ClassAlarmToProcess(Me.m_DBName & "_DataLogDB", "System", "DataLog", 0, Me.m_DBName & " DB Logging Started", False, 0, System.DateTime.Now, 0, False, False)
                        End If
                        SyncLock AlarmsToProcessQueue
                            AlarmsToProcessQueue.Enqueue(valuesAlarm)
                        End SyncLock
                        Me.m_LastAlarmState = False
                    End If
                    ' Errors 8 and 9 are raised by failed inserts in this method; the next
                    ' successful insert clears each with one log entry.
                    If Me.m_SystemErrorWrite8 Then
                        Me.m_SystemErrorWrite8 = False
                        LogSystemError(0, False, "DataLog", SetName, "Write - 008", 8, "ClassDBConn: MultipleWriteDataToFile: " & Me.m_DBName & " OK", False, False, "")
                    End If
                    If Me.m_SystemErrorWrite9 Then
                        Me.m_SystemErrorWrite9 = False
                        LogSystemError(0, False, "DataLog", SetName, "Write - 009", 9, "ClassDBConn: MultipleWriteDataToFile: WriteToServer Try: " & Me.m_DBName & " OK", False, False, "")
                    End If

                Catch WritingToFinalDBException As Exception
                    Dim ExceptionError As String
                    Dim ConnectionIsValid As Boolean = True
                    Dim DoSingleWriteNow As Boolean = True
                    ' A bulk insert broken by a schema change of the target table returns 5 and
                    ' raises error 8, which the next successful insert clears.
                    If WritingToFinalDBException.Message.StartsWith("Insert bulk failed due to a schema change of the target table") Then
                        LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 008", 8, "ClassDBConn: MultipleWriteDataToFile: " & Me.m_DBName & " Buffering to due to schema change. " & WritingToFinalDBException.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        Me.m_SystemErrorWrite8 = True
                        Return 5
                    ElseIf ConnectionIsValid Then
                        LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 009", 9, "ClassDBConn: MultipleWriteDataToFile: Error In WriteToServer Try: " & Me.m_DBName & " Exception: " & WritingToFinalDBException.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
                        Me.m_SystemErrorWrite9 = True

                        If m_LogTransactionsDataLog Then
                            If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                                LogCustomString(Me.m_DBName, "MultipleWriteDataToFile: Error In WriteToServer Try: " & Me.m_DBName & " Exception: ", WritingToFinalDBException)
                            End If

                        End If

                        ' The message is upper-cased so the checks ignore case. A match with any
                        ' listed text returns 6 when single-row retry is off and 1 when it is on.
                        ' The list includes a bad column name, NaN, NULL, a conversion or overflow
                        ' failure and a syntax error. NULL counts wherever it appears in the
                        ' message, and any other exception returns 1.
                        ExceptionError = WritingToFinalDBException.Message.ToUpper
                        If ExceptionError.Contains("INVALID COLUMN NAME") Or ExceptionError.Contains("'NAN'") Or ExceptionError.Contains("NULL") Or ExceptionError.Contains("SQLDATETIME OVERFLOW") Or ExceptionError.Contains("FAILED TO CONVERT PARAMETER") Or ExceptionError.Contains("INVALID CHARACTER") Or ExceptionError.Contains("THE SUPPLIED VALUE IS NOT A VALID INSTANCE") _
           Or ExceptionError.Contains("OVERFLOW ERROR") Or ExceptionError.Contains("CANNOT BE CONVERTED TO TYPE") Or ExceptionError.Contains("LOGIC ERROR") Or ExceptionError.Contains("SYNTAX ERROR") Then
                            If m_WriteSingleAfterMultipleWriteFail = True Then
                                Return 1
                            Else
                                Return 6
                            End If
                        Else
                            Return 1
                        End If
                    End If

                End Try

                '*** Multiple Write Changes - Revision Date(Jan 28, 20) Update Last Logged DateTime
                Try
                    ' These entries feed the duplicate-time check of the next call, and they are
                    ' updated only after the insert did not fail.
                    For writeColumnNumber = 0 To valuesNumberOfDBFields - 1
                        If successLoggedDateTimeVariant(writeColumnNumber) <> Date.MinValue Then
                            m_LastLoggedDateTime(writeColumnNumber) = successLoggedDateTimeVariant(writeColumnNumber)
                        End If
                    Next
                    If Me.m_SystemErrorWrite11 Then
                        Me.m_SystemErrorWrite11 = False
                        LogSystemError(0, False, "DataLog", SetName, "Write - 011", 11, "ClassDBConn: MultipleWriteDataToFile: Updating m_LastLoggedDateTime: " & Me.m_DBName & " OK", False, False, "")
                    End If
                Catch exWrite11 As Exception
                    ' An index error here, such as m_LastLoggedDateTime being shorter than the
                    ' field count, raises error 11 and logs both array lengths. It does not fail
                    ' the batch, since the rows are already stored.
                    LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 011", 11, "ClassDBConn: MultipleWriteDataToFile: Error In updating m_LastLoggedDateTime: " & Me.m_DBName & " Exception: " & exWrite11.Message &
                    " - valuesNumberOfDBFields: " & valuesNumberOfDBFields.ToString &
                    " valuesNumberOfValues: " & valuesNumberOfValues.ToString &
                    " localLastLoggedDateTime Length: " & successLoggedDateTimeVariant.GetLength(0).ToString &
                    " m_LastLoggedDateTime Length: " & m_LastLoggedDateTime.GetLength(0).ToString, False, False, "", New System.Diagnostics.StackFrame(0, True))
                    Me.m_SystemErrorWrite11 = True
                    If m_LogTransactionsDataLog Then
                        If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                            LogCustomString(Me.m_DBName, "MultipleWriteDataToFile: Error In updating m_LastLoggedDateTime: " & Me.m_DBName & " Exception: " & exWrite11.Message &
                        " - valuesNumberOfDBFields: " & valuesNumberOfDBFields.ToString &
                        " valuesNumberOfValues: " & valuesNumberOfValues.ToString &
                        " localLastLoggedDateTime Length: " & successLoggedDateTimeVariant.GetLength(0).ToString &
                        " m_LastLoggedDateTime Length: " & m_LastLoggedDateTime.GetLength(0).ToString, exWrite11)
                        End If
                    End If
                End Try

                ' This is set to the last row index of the batch even when some rows were skipped
                ' or rejected: 10 rows give 9, and an empty batch gives -1.
                LastSuccessRowIndexOnFailure = valuesNumberOfValues - 1
            Else
                For writeColumnNumber = 0 To valuesNumberOfDBFields - 1
                    m_LastLoggedDateTime(writeColumnNumber) = successLoggedDateTimeVariant(writeColumnNumber)
                Next
                LastSuccessRowIndexOnFailure = valuesNumberOfValues - 1
                Return 0
            End If


            ' The connection state is checked only after the insert. If it is not Open, the call
            ' returns 1, and when configured sets the error tag to 12, even though
            ' InsertManyRecords reported success.
            If m_ConnectionState <> ConnectionStateTypes_45.Open Then
                If m_UseTagValueForErrors And m_TagForErrors <> "" And Me.m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                    OASWriteTagValues.AddWriteValue(m_TagForErrors, 12) 'Able to buffer the Value
                    If m_LogTransactionsDataLog Then
                        If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                            LogCustomString(Me.m_DBName, "****** Error Tag set to 12", Nothing)
                        End If
                    End If
                End If
                Return 1  'Can not buffer the value
            End If

            ' Old rows are purged at most once per day, or on an explicit request. The stored day
            ' of the month is compared with today's, in UTC or local time per TimeStampIsUTC. If
            ' m_LastDayRemoved is 14 and today is the 15th, RemoveOldRows runs and 15 is stored.
            Dim OldDayMatched As Boolean = False
            If m_RemoveOldData And m_UseDateAndTimeField Then
                If TimeStampIsUTC Then
                    If m_LastDayRemoved <> Date.UtcNow.Day Then
                        OldDayMatched = True
                    End If
                Else
                    If m_LastDayRemoved <> Date.Now.Day Then
                        OldDayMatched = True
                    End If
                End If
            End If
            If (m_RemoveOldData And (OldDayMatched Or m_RemoveOldDataRequested)) And m_UseDateAndTimeField AndAlso m_ConnectionState = ConnectionStateTypes_45.Open Then
                If TimeStampIsUTC Then
                    m_LastDayRemoved = Date.UtcNow.Day
                Else
                    m_LastDayRemoved = Date.Now.Day
                End If
                RemoveOldRows()
            End If

            ' The confirmation tag is written True after each successful batch, unless
            ' confirmation already happens at buffer time.
            If m_UseTagValueForConfirmation And m_TagForConfirmation <> "" And Me.m_ConfirmWithSuccessWhenWrittenToBuffer = False Then
                OASWriteTagValues.AddWriteValue(m_TagForConfirmation, True)
                If m_LogTransactionsDataLog Then
                    If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = Me.m_DBName Then
                        LogCustomString(Me.m_DBName, "ClassDBConn:MultipleWriteDataToFile: Confirmation Tag set to True", Nothing)
                    End If
                End If
            End If
            If Me.m_SystemErrorWrite12 Then
                Me.m_SystemErrorWrite12 = False
                LogSystemError(0, False, "DataLog", SetName, "Write - 012", 12, "ClassDBConn: MultipleWriteDataToFile: Main OK", False, False, "")
            End If
            ' The timing line for the DBLogBulkInsertTimimg group holds the group name, provider,
            ' row count, insert-call milliseconds and whole-call milliseconds, each preceded by
            ' CSVDelimiter.
            If m_LogTransactionsDataLog Then
                If m_LogTransactionsDataLog_Group = "" OrElse m_LogTransactionsDataLog_Group = "DBLogBulkInsertTimimg" Then
                    LogCustomString("DBLogBulkInsertTimimg", Nothing, CSVDelimiter & Me.SetName & CSVDelimiter & Me.m_Provider.ToString & CSVDelimiter & valuesNumberOfValues.ToString & CSVDelimiter & MultipleWriteBulkInsertTime.TotalMilliseconds.ToString & CSVDelimiter & System.DateTime.Now.Subtract(BeforeLog).TotalMilliseconds.ToString)
                End If


            End If
            Return 0

        Catch ex As Exception
            ' Anything not caught above, such as a failure before the row loop, raises error 12
            ' and returns 1. The next call that reaches the end of the success path clears it.
            LogSystemErrorWithStack(0, True, "DataLog", SetName, "Write - 012", 12, "ClassDBConn: MultipleWriteDataToFile: Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
            Me.m_SystemErrorWrite12 = True
            Return 1
        End Try

    End Function


End Class
