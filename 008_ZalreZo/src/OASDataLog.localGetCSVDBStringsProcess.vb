' Exports every data logging group as one delimited text row, and guards saving of the data
' logging configuration to a file. The export copies the shared group collection while holding its
' lock. It then builds each row outside the lock by appending settings in a fixed column order,
' with CSVDelimiter between fields. Free text and numbers go through FullConvertForExcel, flags
' are written as "1" or "0", and enums are written as labels. The save function rewrites the
' requested path, checks the user's right and confirms that SetConfigFilePath would not alter the
' path before handing it to localSaveDBConfiguration. Both functions report through string arrays
' whose first element is "Success" or "Error", and catch exceptions instead of throwing.
Imports System.Data.Odbc
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Newtonsoft
Imports OASSecurity
Imports ZalreZo.ClassOASProperties
Imports ZalreZo.ClassPLCDevices
Imports ZalreZo.ModuleOASXML
Imports ToolboxVB.Radix552

Partial Class OASDataLog


    ''' <summary>
    ''' Builds the export as a string array. Element 0 is "Success" and each later element is one
    ''' delimited row per data logging group. If no row is produced, the result is the two-element
    ''' pair "Error" and a message. Callers must check element 0 before treating the rest as rows.
    ''' </summary>
    Private Shared Function localGetCSVDBStringsProcess(IncludePassword As Boolean) As String()

        ' Any exception while copying groups or building rows discards every row built so far and
        ' falls to the Catch block. A caller therefore gets either the complete export or an error
        ' pair, never a partial list of rows.
        Try
            ' Declared with upper bound 1, so it has two elements: status and message. It is used
            ' only for the "no groups" result.
            Dim retStrings(1) As String

            ' Grows to hold the status element plus one row per group that is not Nothing. Its
            ' ToArray is the success result.
            Dim returnStrings As New List(Of String)

            ' Added before any row, so index 0 of the success array is always the status and the
            ' rows start at index 1.
            returnStrings.Add("Success")

            ' Counts only the rows appended below. Whether the result is the row array or the "no
            ' groups" error depends on this count, not on how many groups were in the collection.
            Dim dataOK As Integer = 0

            Dim thisDB As ClassDB
            Dim OutString As String

            ' A non-generic SortedList, so its values come back as Object. Its Add throws on a
            ' duplicate key, which would send the whole export to the Catch block.
            Dim oasDBs As New SortedList

            ' Copies the groups into a local SortedList while holding the lock. The long
            ' row-building loop then runs on the copy without holding the lock. The SortedList
            ' also orders the exported rows by key.
            SyncLock DBs.GetConfigDBs
                ' Each pair's key becomes the sort key in oasDBs and its value becomes the group
                ' entry read by index later.
                For Each de As KeyValuePair(Of String, Object) In DBs.GetConfigDBs()
                    oasDBs.Add(de.Key, de.Value)
                Next
            End SyncLock

            ' An empty copy skips the loop entirely. dataOK stays 0 and the function returns the
            ' "no groups" error pair.
            If oasDBs.Count > 0 Then

                ' Walks the groups by index, in the SortedList's key order. Row k of the output
                ' (index k + 1) comes from the k-th non-Nothing entry.
                For i As Integer = 0 To oasDBs.Count - 1

                    ' GetByIndex returns Object, so this assignment relies on an implicit
                    ' conversion to ClassDB. An entry of any other type throws and ends in the
                    ' error pair from the Catch block.
                    thisDB = oasDBs.GetByIndex(i)

                    ' An entry that is Nothing yields no row and is not counted in dataOK. If
                    ' every entry is Nothing, the result is the "no groups" error even though the
                    ' collection was not empty.
                    If thisDB IsNot Nothing Then
                        ' Reset for each group so no text from the previous row carries into this
                        ' one.
                        OutString = ""

                        ' Free-text and numeric settings go through FullConvertForExcel before the
                        ' delimiter is appended. Column order is fixed by the sequence of these
                        ' appends, so a new setting changes the position of every column after it.
                        OutString = OutString & FullConvertForExcel(thisDB.Name) & CSVDelimiter
                        ' A LoggingType value not listed here is written as "Continuous", so the
                        ' column is never empty.
                        Select Case thisDB.LoggingType
                            ' Enum values are written as text labels rather than numbers. Anything
                            ' that reads this export back must match these exact spellings.
                            Case LoggingTypeTypes.Continuous
                                OutString = OutString & "Continuous"
                            Case LoggingTypeTypes.EventDriven
                                OutString = OutString & "EventDriven"
                            Case LoggingTypeTypes.SpecificTimeOfDay
                                OutString = OutString & "SpecificTimeOfDay"
                            Case LoggingTypeTypes.DataChangeNarrow
                                ' The text written for DataChangeNarrow is "DataChange", not the
                                ' enum member's name. Anything reading this column must expect
                                ' that label.
                                OutString = OutString & "DataChange"
                            Case LoggingTypeTypes.Merlin
                                OutString = OutString & "Merlin"
                            Case LoggingTypeTypes.DataChangeRow
                                OutString = OutString & "DataChangeRow"
                            Case LoggingTypeTypes.Snapshot
                                OutString = OutString & "Snapshot"
                            Case LoggingTypeTypes.ContinuousNarrow
                                OutString = OutString & "ContinuousNarrow"
                            Case LoggingTypeTypes.EventDrivenNarrow
                                OutString = OutString & "EventDrivenNarrow"
                            Case Else
                                OutString = OutString & "Continuous"
                        End Select
                        ' Closes the LoggingType column. It is appended after the Select, so it is
                        ' written whichever branch ran.
                        OutString = OutString & CSVDelimiter
                        ' Uses ToString with no format argument, so the value's default text form
                        ' is written. The day and port columns below use the "0" format instead.
                        OutString = OutString & FullConvertForExcel(thisDB.LoggingRate.ToString) & CSVDelimiter
                        ' Each Boolean setting is written as "1" or "0" rather than True/False, so
                        ' the column reads the same in any locale.
                        If thisDB.UseTagValueForLoggingRate Then
                            ' Each flag column in the row uses this same If/Else pattern: True
                            ' writes "1" and False writes "0", followed by the delimiter.
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' The tag name column comes right after its UseTagValue flag. The same
                        ' flag-then-tag pairing is used for activation, confirmation, errors and
                        ' DB server name.
                        OutString = OutString & FullConvertForExcel(thisDB.TagForLoggingRate) & CSVDelimiter
                        ' SnapshotTime is written in its default ToString form after passing
                        ' through FullConvertForExcel.
                        OutString = OutString & FullConvertForExcel(thisDB.SnapshotTime.ToString) & CSVDelimiter
                        If thisDB.LoggingActive Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.UseTagValueToActivateLogging Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Two tag columns in a row: the tag that activates logging, then the tag
                        ' that triggers event-driven logging.
                        OutString = OutString & FullConvertForExcel(thisDB.TagForActivateLogging) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TagForEventDrivenLogging) & CSVDelimiter
                        ' This Select has no Case Else. An unlisted value writes an empty field,
                        ' but the delimiter after it is still added, so the column count stays the
                        ' same.
                        Select Case thisDB.EventDrivenDigitalLogType
                            ' The labels match the enum member names, so for these three values
                            ' the text read back equals the member name.
                            Case EventDrivenDigitalLogTypes.FalseToTrue
                                OutString = OutString & "FalseToTrue"
                            Case EventDrivenDigitalLogTypes.TrueToFalse
                                OutString = OutString & "TrueToFalse"
                            Case EventDrivenDigitalLogTypes.Both
                                OutString = OutString & "Both"
                        End Select
                        OutString = OutString & CSVDelimiter
                        ' PerformOPCDeviceRead is a plain flag column with no paired tag column.
                        If thisDB.PerformOPCDeviceRead Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.UseTagValueForConfirmation Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Any escaping of text such as tag names is left to FullConvertForExcel.
                        ' This function appends its result unchanged.
                        OutString = OutString & FullConvertForExcel(thisDB.TagForConfirmation) & CSVDelimiter
                        If thisDB.UseTagValueForErrors Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TagForErrors) & CSVDelimiter
                        ' ConfirmWithSuccessWhenWrittenToBuffer is written as its own flag column,
                        ' separate from the confirmation tag above.
                        If thisDB.ConfirmWithSuccessWhenWrittenToBuffer Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' This starts the timestamp columns: the date-and-time field flag, its
                        ' field name, the high-resolution flag, the two time-zone flags, and the
                        ' date and time format strings.
                        If thisDB.UseDateAndTimeField Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.DateTimeFieldName) & CSVDelimiter
                        If thisDB.DateTimeFieldHighRes Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.WithTimeZone Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' WithTimeZone and LogWithTimeZone are separate columns, each written from
                        ' its own property.
                        If thisDB.LogWithTimeZone Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Date_Format and Time_Format are written as text through
                        ' FullConvertForExcel, in that order.
                        OutString = OutString & FullConvertForExcel(thisDB.Date_Format) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.Time_Format) & CSVDelimiter
                        ' The separate time field is written as a flag followed by its field name.
                        If thisDB.IncludeTimeField Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TimeFieldName) & CSVDelimiter
                        ' Milliseconds, microseconds and nanoseconds each take two columns, a flag
                        ' and then a field name. That gives six columns in that order.
                        If thisDB.UseMilliSecondFieldName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.MilliSecondFieldName) & CSVDelimiter
                        If thisDB.UseMicroSecondFieldName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.MicroSecondFieldName) & CSVDelimiter
                        If thisDB.UseNanoSecondFieldName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.NanoSecondFieldName) & CSVDelimiter
                        ' DataChangeTagFieldName and DataChangeValueFieldName are written as two
                        ' adjacent text columns before the value data type label.
                        OutString = OutString & FullConvertForExcel(thisDB.DataChangeTagFieldName) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.DataChangeValueFieldName) & CSVDelimiter
                        ' An unlisted data type leaves this field empty. Every row still has the
                        ' same number of columns because the delimiter below is always written.
                        Select Case thisDB.DataChangeValueDataType
                            ' Several labels differ from the enum member names. For example,
                            ' BooleanData is written as "Boolean", DateTimeData as "Date/Time" and
                            ' LongInteger as "Long", so a reader must map these labels back.
                            Case DataTypeDBTypes.BooleanData
                                OutString = OutString & "Boolean"
                            Case DataTypeDBTypes.DateTimeData
                                OutString = OutString & "Date/Time"
                            Case DataTypeDBTypes.DoubleFloatData
                                OutString = OutString & "Double"
                            Case DataTypeDBTypes.IntegerData
                                OutString = OutString & "Integer"
                            Case DataTypeDBTypes.SingleFloatData
                                OutString = OutString & "Single"
                            Case DataTypeDBTypes.StringData
                                OutString = OutString & "String"
                            Case DataTypeDBTypes.NChar
                                OutString = OutString & "NChar"
                            Case DataTypeDBTypes.Varchar
                                OutString = OutString & "Varchar"
                            Case DataTypeDBTypes.NVarchar
                                OutString = OutString & "NVarchar"
                            Case DataTypeDBTypes.LongInteger
                                OutString = OutString & "Long"
                            Case DataTypeDBTypes.ShortInteger
                                OutString = OutString & "Short"
                            Case DataTypeDBTypes.SByteInteger
                                OutString = OutString & "SByte"
                        End Select
                        OutString = OutString & CSVDelimiter
                        ' The text length is written in its default ToString form, right after the
                        ' data type column.
                        OutString = OutString & FullConvertForExcel(thisDB.DataChangeValueTextLength.ToString) & CSVDelimiter
                        If thisDB.LogBooleanTrueAs1 Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' DataChangeDeadband and IncrementTimeWhenMultipleTagsPerField are both
                        ' written in their default ToString form.
                        OutString = OutString & FullConvertForExcel(thisDB.DataChangeDeadband.ToString) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.IncrementTimeWhenMultipleTagsPerField.ToString) & CSVDelimiter
                        If thisDB.DisableNewTimeStampCheck Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Three consecutive buffering flags: when nulls are not allowed, on error,
                        ' and on primary index failure.
                        If thisDB.DoNotBufferWhenNullsAreNotAllowedInDatabase Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.DoNotBufferOnError Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.DoNotBufferOnPrimaryIndexFailure Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' WriteSingleAfterMultipleWriteFail is a flag column that comes just
                        ' before the retry and timing numbers.
                        If thisDB.WriteSingleAfterMultipleWriteFail Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Five numeric columns in fixed order: retries, retry wait, reconnect
                        ' time, timeout and bulk copy timeout, all in default ToString form.
                        OutString = OutString & FullConvertForExcel(thisDB.NumberOfRetries.ToString) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.RetryWaitTime.ToString) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.ReconnectTime.ToString) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.Timeout.ToString) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.BulkCopyTimeout.ToString) & CSVDelimiter
                        ' The table-lock and fire-events flags come just before the bulk copy
                        ' batch size and the multiple-write limit.
                        If thisDB.MultipleWriteWithTableLock Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.MultipleWriteWithFireEvents Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.BulkCopyBatchSize.ToString) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.MultipleWriteLimit.ToString) & CSVDelimiter
                        ' The offset is written in its default ToString form, so a negative offset
                        ' keeps its minus sign. For example, -5 is written as "-5".
                        OutString = OutString & FullConvertForExcel(thisDB.TimeStampOffsetHours.ToString) & CSVDelimiter
                        ' The UTC and local-time conversion flags are written from their own
                        ' properties. Nothing here makes them exclusive, so both columns can be
                        ' "1".
                        If thisDB.ConvertTimestampsToUTC Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.ConvertTimestampsToLocalTime Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Five behaviour flags follow in order: primary index for event logging,
                        ' keep items on scan, skip initial values, skip nulls, and create only one
                        ' record.
                        If thisDB.CreatePrimaryIndexForEventLogging Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.KeepItemsOnScanWhenDisabled Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.DisableLoggingInitialValuesOnActive Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.DisableLoggingNullValues Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.CreateOnlyOneRecord Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' TimeOfDayToLogData is written in its default ToString form. It is
                        ' followed by the previous-day flag used with time-of-day logging.
                        OutString = OutString & FullConvertForExcel(thisDB.TimeOfDayToLogData.ToString) & CSVDelimiter
                        If thisDB.SetDateAndTimeToPreviousDay Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Old-data removal is written as a flag and then a day count. Old CSV file
                        ' removal follows with the same two-column layout.
                        If thisDB.RemoveOldData Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Formatted with "0", so the day count is written without decimals or
                        ' group separators, in the same way as the port columns.
                        OutString = OutString & FullConvertForExcel(thisDB.RemoveOldDataDays.ToString("0")) & CSVDelimiter
                        If thisDB.RemoveOldCSVFiles Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.RemoveOldCSVFilesDays.ToString("0")) & CSVDelimiter
                        ' The LogToDB flag opens the database section. The provider label and all
                        ' provider-specific columns follow it.
                        If thisDB.LogToDB Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' A provider value not listed here is written as "SQLServer". Such a row
                        ' reads back as a SQL Server group.
                        Select Case thisDB.DBProvider
                            ' Unlike the data type labels above, each provider label here equals
                            ' its enum member name.
                            Case DBProviderTypes.SQLServerDesktop_MDSE
                                OutString = OutString & "SQLServerDesktop_MDSE"
                            Case DBProviderTypes.SQLServer
                                OutString = OutString & "SQLServer"
                            Case DBProviderTypes.MSAccess
                                OutString = OutString & "MSAccess"
                            Case DBProviderTypes.Oracle
                                OutString = OutString & "Oracle"
                            Case DBProviderTypes.ODBC
                                OutString = OutString & "ODBC"
                            Case DBProviderTypes.mySQL
                                OutString = OutString & "mySQL"
                            Case DBProviderTypes.MSMQ
                                OutString = OutString & "MSMQ"
                            Case DBProviderTypes.MongoDB
                                OutString = OutString & "MongoDB"
                            Case DBProviderTypes.Cassandra
                                OutString = OutString & "Cassandra"
                            Case DBProviderTypes.PostgreSQL
                                OutString = OutString & "PostgreSQL"
                            Case DBProviderTypes.MariaDB
                                OutString = OutString & "MariaDB"
                            Case DBProviderTypes.SQLite
                                OutString = OutString & "SQLite"
                            Case DBProviderTypes.InfluxDB
                                OutString = OutString & "InfluxDB"
                            Case DBProviderTypes.Redshift
                                OutString = OutString & "Redshift"
                            Case DBProviderTypes.Firebase
                                OutString = OutString & "Firebase"
                            Case Else
                                OutString = OutString & "SQLServer"
                        End Select
                        OutString = OutString & CSVDelimiter

                        ' Any version other than V2 is written as "V1", including unknown values.
                        Select Case thisDB.InfluxDBVersion
                            ' Written for every group, whatever its provider. The InfluxDB columns
                            ' are always present in the row.
                            Case VersionTypes.V1
                                OutString = OutString & "V1"
                            Case VersionTypes.V2
                                OutString = OutString & "V2"
                            Case Else
                                OutString = OutString & "V1"
                        End Select
                        OutString = OutString & CSVDelimiter
                        ' Bucket, organisation and URL are written as text in that order, ahead of
                        ' the token column.
                        OutString = OutString & FullConvertForExcel(thisDB.InfluxDBBucket) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.InfluxDBOrg) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.InfluxDBUrl) & CSVDelimiter
                        ' Only three columns depend on IncludePassword: InfluxDBToken here,
                        ' SecretKey and DBPassword. Each is left empty when the flag is False, and
                        ' every other column is written the same either way.
                        If IncludePassword Then
                            OutString = OutString & FullConvertForExcel(thisDB.InfluxDBToken)
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Url and DBServerName are written as text. They are followed by the
                        ' server-name flag and tag pair.
                        OutString = OutString & FullConvertForExcel(thisDB.Url) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.DBServerName) & CSVDelimiter
                        If thisDB.UseTagValueForDBServerName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TagForDBServerName) & CSVDelimiter
                        ' MongoDBSrv is a single flag column, placed before the cloud-related text
                        ' columns.
                        If thisDB.MongoDBSrv Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' Region, cluster and access key are written as text in that order, ahead
                        ' of the gated secret key.
                        OutString = OutString & FullConvertForExcel(thisDB.AmazonRegion) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.Cluster) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.AccessKey) & CSVDelimiter
                        ' The delimiter after this If is written even when the secret key is
                        ' skipped, so the column stays in place.
                        If IncludePassword Then
                            OutString = OutString & FullConvertForExcel(thisDB.SecretKey)
                        End If
                        OutString = OutString & CSVDelimiter
                        ' The SSL flag is followed by the certificate and key text columns and
                        ' then the MySQL SSL mode label.
                        If thisDB.EnableSSL Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.SSLCertificate) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.SSLKey) & CSVDelimiter
                        ' This Select has no Case Else, so an unlisted SSL mode leaves the field
                        ' empty while keeping the column.
                        Select Case thisDB.MySQLSSLMode
                            Case MySQLSSLModes.None
                                OutString = OutString & "None"
                            Case MySQLSSLModes.Preferred
                                OutString = OutString & "Preferred"
                            Case MySQLSSLModes.Required
                                OutString = OutString & "Required"
                        End Select
                        OutString = OutString & CSVDelimiter
                        ' The "0" format prints the number with no decimal places and no group
                        ' separators. For example, 1433 is written as "1433", not "1,433".
                        OutString = OutString & FullConvertForExcel(thisDB.MongoDBPort.ToString("0")) & CSVDelimiter
                        ' Nine port columns follow in fixed order: MongoDB, Cassandra, PostgreSQL,
                        ' SQL Server, Oracle, mySQL, MariaDB, InfluxDB and Redshift. All are
                        ' formatted with "0".
                        OutString = OutString & FullConvertForExcel(thisDB.CassandraPort.ToString("0")) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.PostgreSQLPort.ToString("0")) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.SQLServerPort.ToString("0")) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.OraclePort.ToString("0")) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.mySQLPort.ToString("0")) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.MariaDBPort.ToString("0")) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.InfluxDBPort.ToString("0")) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.RedshiftPort.ToString("0")) & CSVDelimiter
                        ' InfluxDB indexed fields and retention time are already text and are
                        ' written through FullConvertForExcel without ToString.
                        OutString = OutString & FullConvertForExcel(thisDB.InfluxDBIndexedFields) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.InfluxDBRetentionTime) & CSVDelimiter
                        ' The Oracle TNS names flag is followed by the folder column, whether or
                        ' not the flag is set.
                        If thisDB.OracleUseTNSNamesFile Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.OracleTNSNamesFolder) & CSVDelimiter
                        ' The database name, table name and query string each use the same layout:
                        ' the value, then its UseTagValue flag, then the tag.
                        OutString = OutString & FullConvertForExcel(thisDB.DatabaseName) & CSVDelimiter
                        If thisDB.UseTagValueForDatabaseName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TagForDatabaseName) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TableName) & CSVDelimiter
                        If thisDB.UseTagValueForTableName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TagForTableName) & CSVDelimiter
                        ' Three table and query behaviour flags follow: create and verify the
                        ' table, update with the query string, and insert when the query finds no
                        ' records.
                        If thisDB.CreateAndVerifyTable Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.UpdateWithQueryString Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.InsertIfQueryRecordsDoNotExist Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' The query string is written as free text through FullConvertForExcel,
                        ' like the table and database names.
                        OutString = OutString & FullConvertForExcel(thisDB.QueryString) & CSVDelimiter
                        If thisDB.UseTagValueForQueryString Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TagForQueryString) & CSVDelimiter
                        ' The stored procedure flag and the Windows authentication flag are
                        ' written just before the user name.
                        If thisDB.StoredProcedureLogging Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.UseWinNTAuthentication Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' The user name is written in every export. Only the password after it is
                        ' gated.
                        OutString = OutString & FullConvertForExcel(thisDB.DBUserName) & CSVDelimiter
                        ' The password column is always present. Without IncludePassword it is
                        ' left empty, but the delimiter below is still written. This keeps every
                        ' later column at the same position whether or not passwords are exported.
                        If IncludePassword Then
                            OutString = OutString & FullConvertForExcel(thisDB.DBPassword)
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.TrustServerCertificate Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' ConnectTimeout is appended in its default ToString form without passing
                        ' through FullConvertForExcel, unlike the other numeric columns.
                        OutString = OutString & thisDB.ConnectTimeout.ToString & CSVDelimiter
                        If thisDB.UseGetAppLock Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' The LogToCSV flag opens the CSV file section. The path, file name,
                        ' name-suffix flags, extension, header, overwrite and separator columns
                        ' follow it.
                        If thisDB.LogToCSV Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' The CSV path and the CSV file name each use the layout of value, then
                        ' UseTagValue flag, then tag.
                        OutString = OutString & FullConvertForExcel(thisDB.PathForCSVFileName) & CSVDelimiter
                        If thisDB.UseTagValueToChangePathForCSVFileName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TagForPathForCSVFileName) & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.CSVFileName) & CSVDelimiter
                        If thisDB.UseTagValueToChangeCSVFileName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        OutString = OutString & FullConvertForExcel(thisDB.TagForCSVFileName) & CSVDelimiter
                        ' Six name-suffix flags follow in order: year, month, day, date, hour and
                        ' minute. Each is a separate "1" or "0" column.
                        If thisDB.AppendYearToCSVFileName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.AppendMonthToCSVFileName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.AppendDayToCSVFileName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.AppendDateToCSVFileName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.AppendHourToCSVFileName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.AppendMinuteToCSVFileName Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' The extension is written as text after the six suffix flags.
                        OutString = OutString & FullConvertForExcel(thisDB.CSVFileNameExtension) & CSVDelimiter
                        ' The header flag and the overwrite flag come just before the separator
                        ' character column.
                        If thisDB.IncludeCSVHeader Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        If thisDB.CSVOverwriteFile Then
                            OutString = OutString & "1"
                        Else
                            OutString = OutString & "0"
                        End If
                        OutString = OutString & CSVDelimiter
                        ' This is a stored setting written as one field. The fields of this row
                        ' are separated by CSVDelimiter, not by this value.
                        OutString = OutString & FullConvertForExcel(thisDB.CSVSeparatorCharacter) & CSVDelimiter
                        ' Every row ends with the literal "Last Column" after the final delimiter.
                        ' This marks the end of the row, and the exported value before it is never
                        ' the last field.
                        OutString = OutString & "Last Column"

                        ' The finished row is added after its Name column and the "Last Column"
                        ' marker, so each entry is one complete group.
                        returnStrings.Add(OutString)
                        ' Incremented only here, right after an Add. dataOK therefore always
                        ' equals the number of rows in returnStrings.
                        dataOK = dataOK + 1
                    End If
                Next
            End If

            ' dataOK counts only the rows actually added. returnStrings always holds "Success"
            ' plus exactly dataOK rows.
            If dataOK > 0 Then
                ' The array length is dataOK + 1. For example, three groups with one Nothing entry
                ' give three elements: "Success" and two rows.
                Return returnStrings.ToArray
            Else
                ' This reuses the two-element array declared at the top. Element 0 is the status
                ' and element 1 is the message, the same shape as the Catch result.
                retStrings(0) = "Error"
                retStrings(1) = "There are no Data Logging Groups to Export"
                Return retStrings
            End If

        Catch ex As Exception
            ' Only the exception message is logged, and only when m_LogErrors is set. The caller
            ' receives a fixed message without the exception text.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: localGetCSVDBStrings: Main Exception: " & ex.Message)
            ' A new array is declared here because the one declared inside the Try block is not in
            ' scope in the Catch block.
            Dim retStrings(1) As String
            retStrings(0) = "Error"
            retStrings(1) = "Error performing CSV export for data logging groups"
            Return retStrings
        End Try

    End Function

    ''' <summary>
    ''' Saves the data logging configuration only after a non-empty path, a user with the
    ''' SaveDataLoggingConfiguration right, and a path that SetConfigFilePath leaves unchanged. Each
    ''' failure returns a two-element array of "Error" and a message. CallDirectly is passed through
    ''' unchanged to localSaveDBConfiguration.
    ''' </summary>
    Friend Shared Function SecureSaveDBConfiguration(SecUserName As String, SecPasswordEncrypted As String, ConfigurationFilePath As String, CallDirectly As Boolean) As String()

        ' Every check below returns its own error pair. Only an unexpected exception reaches the
        ' generic message in the Catch block.
        Try

            ' Shared by each early return below. Each return fills both elements before returning.
            Dim retStrings(1) As String

            ' The two early checks use the path exactly as given, before any rewriting. A blank
            ' path, or the bare folder name with no file, is refused before the security check
            ' runs.
            If ConfigurationFilePath = "" Then
                ' An empty path is refused before any rewriting or user check takes place.
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Save Data Logging Configuration, File Name is Blank"
                Return retStrings
            End If

            ' Only the bare folder name is caught here. "ConfigFiles\" with nothing after it is
            ' still rewritten below.
            If ConfigurationFilePath = "ConfigFiles" Then
                retStrings(0) = "Error"
                retStrings(1) = "Cannot Save Data Logging Configuration, File Name is not specified"
                Return retStrings
            End If


            ' The prefix test is case-sensitive, so only the exact spelling "ConfigFiles" followed
            ' by either slash is rewritten. Remove(0, 12) drops "ConfigFiles" and its separator.
            ' For example, "ConfigFiles\Plant.DataLog" becomes "Plant.DataLog" before configFilesDir
            ' and the system's separator are put in front.
            If ConfigurationFilePath.StartsWith("ConfigFiles\") Or ConfigurationFilePath.StartsWith("ConfigFiles/") Then
                ConfigurationFilePath = ConfigurationFilePath.Remove(0, 12)
                ' Path.DirectorySeparatorChar is the platform's separator. The slash style of the
                ' request does not carry into the rebuilt path.
                ConfigurationFilePath = OASSystem.configFilesDir & System.IO.Path.DirectorySeparatorChar & ConfigurationFilePath
            End If

            ' A single leading backslash is taken as relative to baseDir, and that backslash is
            ' dropped before baseDir is prepended. A path starting with "\\" is left as it is, so
            ' network share paths are not rewritten.
            If ConfigurationFilePath.StartsWith("\") Then
                If Not ConfigurationFilePath.StartsWith("\\") Then
                    ' baseDir is joined directly to the rest of the path with no separator added.
                    ' For example, "\Data\x.DataLog" becomes baseDir followed by "Data\x.DataLog".
                    ConfigurationFilePath = OASSystem.baseDir & ConfigurationFilePath.Remove(0, 1)
                End If
            End If

            ' Holds the path after the prefix rewrites but before SetConfigFilePath. The later
            ' comparison depends on keeping both forms.
            Dim OrigConfigurationFilePath As String = ConfigurationFilePath

            ' SetConfigFilePath is given the ".DataLog" extension. Its result is both the path
            ' compared below and the path that is saved.
            ConfigurationFilePath = OASConvert.SetConfigFilePath(ConfigurationFilePath, ".DataLog")

            ' Starts empty so the security error message has no extra text when ValidUserID
            ' supplies none.
            Dim SecurityErrMsg As String = ""
            ' The user is checked before the path comparison. A caller without the
            ' SaveDataLoggingConfiguration right therefore gets only the security error, and never
            ' the message below that spells out configFilesDir.
            If Not OASUsers.ValidUserID(SecUserName, SecPasswordEncrypted, "SaveDataLoggingConfiguration", SecurityErrMsg, False) Then
                retStrings(0) = "Error"
                ' The two vbNewLine values leave a blank line between the fixed message and
                ' SecurityErrMsg.
                retStrings(1) = "Invalid Security Access for Saving Data Logging Configuration" & vbNewLine & vbNewLine & SecurityErrMsg
                Return retStrings
            End If

            ' SetConfigFilePath's result is compared with the path as it stood before the call,
            ' ignoring letter case. Any other difference is treated as the file being outside
            ' configFilesDir or lacking the .DataLog extension, and the save is refused. So a
            ' request passes only when it already names the exact target path.
            If OrigConfigurationFilePath.ToLower <> ConfigurationFilePath.ToLower Then
                ' Both paths are compared after ToLower. For example, "X.DATALOG" and "x.datalog"
                ' count as the same path here.
                retStrings(0) = "Error"
                retStrings(1) = "File must be saved to " & OASSystem.configFilesDir & " directory with file extension .DataLog"
                Return retStrings
            End If

            ' Reached only when the path is already in its normalized form. The checked path is
            ' the one that gets saved.
            Return localSaveDBConfiguration(ConfigurationFilePath, CallDirectly)

        Catch ex As Exception
            ' The log entry names the function and its exception message. The caller receives only
            ' a fixed message.
            If OASLogs.m_LogErrors Then OASLogs.LogError("ModuleCommon: SecureSaveDBConfiguration: Main Exception: " & ex.Message)
            ' A new array is declared here because the one declared inside the Try block is not in
            ' scope in the Catch block.
            Dim retStrings(1) As String
            retStrings(0) = "Error"
            retStrings(1) = "Error Saving Data Logging Configuration"
            Return retStrings
        End Try

    End Function

End Class
