' Reads the configuration of one data-logging group, looked up by name through DBs.GetDB, and
' returns it as a two-element array whose first item is "Success" or "Error" and whose second is
' the payload or an error message. Each setting is recorded twice as it is read: once at a fixed
' index in a positional array, and once as a name/value pair in two parallel lists. The caller's
' Version picks which form is returned. Below 2, the positional array goes back as it is. At 2 and
' above, the name/value pairs become ClassProperty objects and are passed to
' ClassOASProperties.ConvertPropertiesToArray with the requested conversion version and protobuf
' flag. Failures are returned as data rather than thrown, and they are logged only when
' m_LogErrors is set.
Imports System.Net.Sockets
Imports ZalreZo.OASLogs
Imports ZalreZo.OASMeta
Imports ZalreZo.OASDB
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports MongoDB.Driver
Imports MongoDB.Bson
Imports System.Text.RegularExpressions
Imports Confluent.Kafka
Imports MongoDB.Bson.Serialization
Imports System.Collections.Concurrent
Imports BrateRa

Partial Class OASDataLog

    ''' <summary>
    ''' Returns a two-element Object array instead of throwing. Element 0 is the status string and
    ''' element 1 is either the payload or a readable message, so callers must test element 0 before
    ''' using element 1. DBName selects the group and Version selects the payload form.
    ''' ConvertPropertiesVersion and UseProtobuf are read only when Version is 2 or more, and they
    ''' are passed straight to ConvertPropertiesToArray.
    ''' </summary>
    Private Shared Function localGetDB_Parameter_ValuesProcess(ByVal DBName As String, ByVal Version As Integer, ByVal ConvertPropertiesVersion As Integer, ByVal UseProtobuf As Boolean) As Object
        ' An upper bound of 1 gives exactly two slots, status and payload. Every exit path reuses
        ' this same array, including the final Catch.
        Dim ReturnArray(1) As Object
        ' The outer Try makes any failure after this point, not only a missing group, come back as
        ' an "Error" pair rather than an exception.
        Try
            Dim adb As ClassDB
            ' The lookup has its own Try so that an exception from GetDB is reported with the same
            ' missing-group message as a Nothing result. Without it, the exception would fall
            ' through to the generic message of the outer Catch.
            Try
                adb = DBs.GetDB(DBName)
                ' A name that matches no group comes back as Nothing. The method returns at once,
                ' so nothing below runs against a null group.
                If adb Is Nothing Then
                    If m_LogErrors Then LogError("GetDB_Parameter_Value: Logging Group does not exist DBName: " & DBName)
                    ReturnArray(0) = "Error"
                    ReturnArray(1) = "Cannot Obtain Data Logging Parameters, Group does not exist"
                    Return ReturnArray
                End If
            Catch ex As Exception
                If m_LogErrors Then LogError("GetDB_Parameter_Value: Logging Group does not exist DBName: " & DBName)
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Cannot Obtain Data Logging Parameters, Group does not exist"
                Return ReturnArray
            End Try
            If adb Is Nothing Then
                If m_LogErrors Then LogError("GetDB_Parameter_Value: Logging Group does not exist DBName: " & DBName)
                ReturnArray(0) = "Error"
                ReturnArray(1) = "Cannot Obtain Data Logging Parameters, Group does not exist"
                Return ReturnArray
            End If
            ' Names and Values are parallel lists: entry i of Names labels entry i of Values, and
            ' the Version 2 path pairs them by index alone. Each setting below therefore has to
            ' add exactly one name and exactly one value. Otherwise every later pair is
            ' misaligned.
            Dim Names As List(Of Object) = New List(Of Object)
            Dim Values As List(Of Object) = New List(Of Object)
            ' The positional array takes its length from DBParameterTypesArray, but the indices
            ' written below run up to 141, so that table needs at least 142 rows. With fewer rows,
            ' the first out-of-range write throws and the outer Catch turns the whole call into
            ' the generic error. Version 1 callers read these slots by number, so each index is a
            ' fixed position.
            Dim RetArray(DBParameterTypesArray.GetLength(0) - 1) As Object
            ' Slot 0 repeats the success status inside the positional payload and slot 1 carries
            ' the group name. The property form sends the name instead as its first pair, "Name".
            RetArray(0) = "Success"
            RetArray(1) = adb.Name

            Names.Add("Name")
            Values.Add(adb.Name)

            ' Field metadata is packed into one flat array: two header slots, then five blocks of
            ' N entries each, where N is the field count. VB upper bounds are inclusive, so N*5+1
            ' gives N*5+2 slots. With N = 2 the array has 12 slots: names at 2-3, tags at 4-5,
            ' type labels at 6-7, text lengths at 8-9 and insert-only flags at 10-11. With no
            ' fields it holds only the two header slots, 3 and 0.
            Dim FieldArray(adb.DBFields.GetLength(0) * 5 + 1) As Object
            ' The constant 3 in slot 0 marks which layout follows. Slot 1 holds N so that a reader
            ' can find each block's start as block*N+2.
            FieldArray(0) = 3                               'Version
            FieldArray(1) = adb.DBFields.GetLength(0)
            ' Count is the field's position inside every block. Field k's five entries sit at k+2,
            ' k+N+2, k+2N+2, k+3N+2 and k+4N+2, and Count is advanced once at the end of each
            ' pass.
            Dim Count As Integer = 0
            For Each Field As ClassDBField In adb.DBFields
                FieldArray(Count + 2) = CType(Field.DBFieldName, String)
                FieldArray(Count + adb.DBFields.GetLength(0) + 2) = Field.Tags
                ' The type label is preset to "Double" before the Select. A DataType with no
                ' matching Case therefore still leaves a label in the slot rather than Nothing.
                FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Double"
                ' The field's DataType enum is turned into a display string. Unlike
                ' DataChangeValueDataType further down, the label is the only type information
                ' either output receives for a field.
                Select Case Field.DataType
                    Case ClassOASProperties.DataTypeDBTypes.BooleanData
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Boolean"
                    Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Double"
                    Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Single"
                    Case ClassOASProperties.DataTypeDBTypes.IntegerData
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Integer"
                    Case ClassOASProperties.DataTypeDBTypes.StringData
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "String"
                    Case ClassOASProperties.DataTypeDBTypes.NChar
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "NChar"
                    Case ClassOASProperties.DataTypeDBTypes.Varchar
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Varchar"
                    Case ClassOASProperties.DataTypeDBTypes.NVarchar
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "NVarchar"
                    Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Date/Time"
                    Case ClassOASProperties.DataTypeDBTypes.LongInteger
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Long"
                    Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "Short"
                    Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                        FieldArray(Count + (adb.DBFields.GetLength(0) * 2) + 2) = "SByte"
                End Select
                ' TextLength and InsertOnly are stored unchanged in the fourth and fifth blocks.
                FieldArray(Count + (adb.DBFields.GetLength(0) * 3) + 2) = Field.TextLength
                FieldArray(Count + (adb.DBFields.GetLength(0) * 4) + 2) = Field.InsertOnly
                Count = Count + 1
            Next
            ' The same FieldArray object is placed in both outputs, so the positional and property
            ' forms carry identical field metadata under the name "DBFields".
            RetArray(2) = FieldArray

            Names.Add("DBFields")
            Values.Add(FieldArray)

            ' The name is added before the Select and the value inside it. The Select must
            ' therefore add a value for every LoggingType a group can hold, or Names and Values
            ' fall out of step. The positional form gets a string label, while the property form
            ' gets the matching ClassOASProperties.LoggingTypes member. DataChangeNarrow is
            ' labelled just "DataChange" in the positional form.
            Names.Add("LoggingType")
            Select Case adb.LoggingType
                Case LoggingTypeTypes.Continuous
                    RetArray(3) = "Continuous"
                    Values.Add(ClassOASProperties.LoggingTypes.Continuous)
                Case LoggingTypeTypes.EventDriven
                    RetArray(3) = "EventDriven"
                    Values.Add(ClassOASProperties.LoggingTypes.Event_x_Driven)
                Case LoggingTypeTypes.SpecificTimeOfDay
                    RetArray(3) = "SpecificTimeOfDay"
                    Values.Add(ClassOASProperties.LoggingTypes.Specific_x_Time_x_of_x_Day)
                Case LoggingTypeTypes.DataChangeNarrow
                    RetArray(3) = "DataChange"
                    Values.Add(ClassOASProperties.LoggingTypes.Data_x_Change_x_Narrow)
                Case LoggingTypeTypes.Merlin
                    RetArray(3) = "Merlin"
                    Values.Add(ClassOASProperties.LoggingTypes.Merlin)
                Case LoggingTypeTypes.DataChangeRow
                    RetArray(3) = "DataChangeRow"
                    Values.Add(ClassOASProperties.LoggingTypes.Data_x_Change_x_Row)
                Case LoggingTypeTypes.Snapshot
                    RetArray(3) = "Snapshot"
                    Values.Add(ClassOASProperties.LoggingTypes.Snapshot)
                Case LoggingTypeTypes.ContinuousNarrow
                    RetArray(3) = "ContinuousNarrow"
                    Values.Add(ClassOASProperties.LoggingTypes.Continuous_x_Narrow)
                Case LoggingTypeTypes.EventDrivenNarrow
                    RetArray(3) = "EventDrivenNarrow"
                    Values.Add(ClassOASProperties.LoggingTypes.Event_x_Driven_x_Narrow)
            End Select
            ' From here most settings follow one pattern: the raw group value goes to its fixed
            ' index, and the same value goes to Values under the property's own name.
            RetArray(4) = adb.LoggingRate
            Names.Add("LoggingRate")
            Values.Add(adb.LoggingRate)
            RetArray(5) = adb.LoggingActive
            Names.Add("LoggingActive")
            Values.Add(adb.LoggingActive)
            RetArray(6) = adb.UseTagValueToActivateLogging
            Names.Add("UseTagValueToActivateLogging")
            Values.Add(adb.UseTagValueToActivateLogging)
            RetArray(7) = adb.TagForActivateLogging
            Names.Add("TagForActivateLogging")
            Values.Add(adb.TagForActivateLogging)
            RetArray(8) = adb.TagForEventDrivenLogging
            Names.Add("TagForEventDrivenLogging")
            Values.Add(adb.TagForEventDrivenLogging)
            RetArray(9) = adb.DateTimeFieldName
            Names.Add("DateTimeFieldName")
            Values.Add(adb.DateTimeFieldName)
            RetArray(10) = adb.MilliSecondFieldName
            Names.Add("MilliSecondFieldName")
            Values.Add(adb.MilliSecondFieldName)
            RetArray(11) = adb.CreateOnlyOneRecord
            Names.Add("CreateOnlyOneRecord")
            Values.Add(adb.CreateOnlyOneRecord)
            RetArray(12) = adb.TimeOfDayToLogData
            Names.Add("TimeOfDayToLogData")
            ' The positional form keeps TimeOfDayToLogData as stored, but the property form
            ' carries a Date. The value is therefore added to tick zero, the midnight that starts
            ' the Date range. A time of day of 13:30 becomes a Date whose time part is 13:30 and
            ' whose date part is that first day.
            Dim NewBaseDateDT As Date = New Date(0)
            NewBaseDateDT = NewBaseDateDT + adb.TimeOfDayToLogData
            Values.Add(NewBaseDateDT)
            RetArray(13) = adb.SetDateAndTimeToPreviousDay
            Names.Add("SetDateAndTimeToPreviousDay")
            Values.Add(adb.SetDateAndTimeToPreviousDay)
            RetArray(14) = adb.RemoveOldData
            Names.Add("RemoveOldData")
            Values.Add(adb.RemoveOldData)
            RetArray(15) = adb.RemoveOldDataDays
            Names.Add("RemoveOldDataDays")
            Values.Add(adb.RemoveOldDataDays)
            RetArray(16) = adb.LogToCSV
            Names.Add("LogToCSV")
            Values.Add(adb.LogToCSV)
            RetArray(17) = adb.AppendDateToCSVFileName
            Names.Add("AppendDateToCSVFileName")
            Values.Add(adb.AppendDateToCSVFileName)
            RetArray(18) = adb.AppendHourToCSVFileName
            Names.Add("AppendHourToCSVFileName")
            Values.Add(adb.AppendHourToCSVFileName)
            RetArray(19) = adb.AppendMinuteToCSVFileName
            Names.Add("AppendMinuteToCSVFileName")
            Values.Add(adb.AppendMinuteToCSVFileName)
            RetArray(20) = adb.PathForCSVFileName
            Names.Add("PathForCSVFileName")
            Values.Add(adb.PathForCSVFileName)
            RetArray(21) = adb.UseTagValueToChangePathForCSVFileName
            Names.Add("UseTagValueToChangePathForCSVFileName")
            Values.Add(adb.UseTagValueToChangePathForCSVFileName)
            RetArray(22) = adb.TagForPathForCSVFileName
            Names.Add("TagForPathForCSVFileName")
            Values.Add(adb.TagForPathForCSVFileName)
            RetArray(23) = adb.CSVFileName
            Names.Add("CSVFileName")
            Values.Add(adb.CSVFileName)
            RetArray(24) = adb.UseTagValueToChangeCSVFileName
            Names.Add("UseTagValueToChangeCSVFileName")
            Values.Add(adb.UseTagValueToChangeCSVFileName)
            RetArray(25) = adb.TagForCSVFileName
            Names.Add("TagForCSVFileName")
            Values.Add(adb.TagForCSVFileName)
            RetArray(26) = adb.LogToDB
            Names.Add("LogToDB")
            Values.Add(adb.LogToDB)
            ' As with LoggingType, the name goes in before the Select and the value inside it, so
            ' every provider a group can hold needs a Case here. The group's own DBProviderTypes
            ' value becomes a label string in slot 27 and a ClassOASProperties.DBProviderTypes
            ' member in the property form.
            Names.Add("DBProvider")
            Select Case adb.DBProvider
                Case DBProviderTypes.MSAccess
                    RetArray(27) = "MSAccess"
                    Values.Add(ClassOASProperties.DBProviderTypes.MS_x_Access)
                Case DBProviderTypes.ODBC
                    RetArray(27) = "ODBC"
                    Values.Add(ClassOASProperties.DBProviderTypes.ODBC)
                Case DBProviderTypes.SQLServerDesktop_MDSE
                    RetArray(27) = "SQLServerDesktop_MDSE"
                    Values.Add(ClassOASProperties.DBProviderTypes.SQL_x_Server_x_MDSE)
                Case DBProviderTypes.SQLServer
                    RetArray(27) = "SQLServer"
                    Values.Add(ClassOASProperties.DBProviderTypes.SQL_x_Server)
                Case DBProviderTypes.Oracle
                    RetArray(27) = "Oracle"
                    Values.Add(ClassOASProperties.DBProviderTypes.Oracle)
                Case DBProviderTypes.mySQL
                    RetArray(27) = "mySQL"
                    Values.Add(ClassOASProperties.DBProviderTypes.mySQL)
                Case DBProviderTypes.MSMQ
                    RetArray(27) = "MSMQ"
                    Values.Add(ClassOASProperties.DBProviderTypes.MSMQ)
                Case DBProviderTypes.MongoDB
                    RetArray(27) = "MongoDB"
                    Values.Add(ClassOASProperties.DBProviderTypes.MongoDB)
                Case DBProviderTypes.Cassandra
                    RetArray(27) = "Cassandra"
                    Values.Add(ClassOASProperties.DBProviderTypes.Cassandra)
                Case DBProviderTypes.PostgreSQL
                    RetArray(27) = "PostgreSQL"
                    Values.Add(ClassOASProperties.DBProviderTypes.PostgreSQL)
                Case DBProviderTypes.MariaDB
                    RetArray(27) = "MariaDB"
                    Values.Add(ClassOASProperties.DBProviderTypes.MariaDB)
                Case DBProviderTypes.SQLite
                    RetArray(27) = "SQLite"
                    Values.Add(ClassOASProperties.DBProviderTypes.SQLite)
                Case DBProviderTypes.InfluxDB
                    RetArray(27) = "InfluxDB"
                    Values.Add(ClassOASProperties.DBProviderTypes.InfluxDB)
                Case DBProviderTypes.Redshift
                    RetArray(27) = "Redshift"
                    Values.Add(ClassOASProperties.DBProviderTypes.Redshift)
                Case DBProviderTypes.Firebase
                    RetArray(27) = "Firebase"
                    Values.Add(ClassOASProperties.DBProviderTypes.Firebase)
            End Select
            ' Server, database and table names are returned as stored. The UseTagValueFor flags
            ' and Tag names that follow are separate settings returned beside them; no tag is
            ' resolved to a value here.
            RetArray(28) = adb.DBServerName
            Names.Add("DBServerName")
            Values.Add(adb.DBServerName)
            RetArray(29) = adb.DatabaseName
            Names.Add("DatabaseName")
            Values.Add(adb.DatabaseName)
            RetArray(30) = adb.TableName
            Names.Add("TableName")
            Values.Add(adb.TableName)
            RetArray(31) = adb.UseWinNTAuthentication
            Names.Add("UseWinNTAuthentication")
            Values.Add(adb.UseWinNTAuthentication)
            RetArray(32) = adb.DBUserName
            Names.Add("DBUserName")
            Values.Add(adb.DBUserName)
            RetArray(33) = adb.DBPassword
            Names.Add("DBPassword")
            Values.Add(adb.DBPassword)
            RetArray(34) = adb.UseTagValueForDBServerName
            Names.Add("UseTagValueForDBServerName")
            Values.Add(adb.UseTagValueForDBServerName)
            RetArray(35) = adb.TagForDBServerName
            Names.Add("TagForDBServerName")
            Values.Add(adb.TagForDBServerName)
            RetArray(36) = adb.UseTagValueForDatabaseName
            Names.Add("UseTagValueForDatabaseName")
            Values.Add(adb.UseTagValueForDatabaseName)
            RetArray(37) = adb.TagForDatabaseName
            Names.Add("TagForDatabaseName")
            Values.Add(adb.TagForDatabaseName)
            RetArray(38) = adb.UseTagValueForTableName
            Names.Add("UseTagValueForTableName")
            Values.Add(adb.UseTagValueForTableName)
            RetArray(39) = adb.TagForTableName
            Names.Add("TagForTableName")
            Values.Add(adb.TagForTableName)
            RetArray(40) = adb.CSVSeparatorCharacter
            Names.Add("CSVSeparatorCharacter")
            Values.Add(adb.CSVSeparatorCharacter)
            RetArray(41) = adb.UseMilliSecondFieldName
            Names.Add("UseMilliSecondFieldName")
            Values.Add(adb.UseMilliSecondFieldName)
            RetArray(42) = adb.UseMicroSecondFieldName
            Names.Add("UseMicroSecondFieldName")
            Values.Add(adb.UseMicroSecondFieldName)
            RetArray(43) = adb.MicroSecondFieldName
            Names.Add("MicroSecondFieldName")
            Values.Add(adb.MicroSecondFieldName)
            RetArray(44) = adb.UseNanoSecondFieldName
            Names.Add("UseNanoSecondFieldName")
            Values.Add(adb.UseNanoSecondFieldName)
            RetArray(45) = adb.NanoSecondFieldName
            Names.Add("NanoSecondFieldName")
            Values.Add(adb.NanoSecondFieldName)
            RetArray(46) = adb.UseTagValueForConfirmation
            Names.Add("UseTagValueForConfirmation")
            Values.Add(adb.UseTagValueForConfirmation)
            RetArray(47) = adb.TagForConfirmation
            Names.Add("TagForConfirmation")
            Values.Add(adb.TagForConfirmation)
            RetArray(48) = adb.UseTagValueForErrors
            Names.Add("UseTagValueForErrors")
            Values.Add(adb.UseTagValueForErrors)
            RetArray(49) = adb.TagForErrors
            Names.Add("TagForErrors")
            Values.Add(adb.TagForErrors)
            RetArray(50) = adb.DataChangeTagFieldName
            Names.Add("DataChangeTagFieldName")
            Values.Add(adb.DataChangeTagFieldName)
            RetArray(51) = adb.DataChangeValueFieldName
            Names.Add("DataChangeValueFieldName")
            Values.Add(adb.DataChangeValueFieldName)
            ' This Select reads the same DataTypeDBTypes enum as the per-field loop. Unlike that
            ' loop, it puts a ClassOASProperties.DBFieldDataTypes member into the property form
            ' and has no preset label. Every type a group can hold therefore needs a Case to fill
            ' slot 52 and to keep Values aligned with Names.
            Names.Add("DataChangeValueDataType")
            Select Case adb.DataChangeValueDataType
                Case ClassOASProperties.DataTypeDBTypes.BooleanData
                    RetArray(52) = "Boolean"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.Boolean)
                Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                    RetArray(52) = "Double"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.Double)
                Case ClassOASProperties.DataTypeDBTypes.SingleFloatData
                    RetArray(52) = "Single"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.Single)
                Case ClassOASProperties.DataTypeDBTypes.IntegerData
                    RetArray(52) = "Integer"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.Integer)
                Case ClassOASProperties.DataTypeDBTypes.StringData
                    RetArray(52) = "String"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.String)
                Case ClassOASProperties.DataTypeDBTypes.NChar
                    RetArray(52) = "NChar"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.NChar)
                Case ClassOASProperties.DataTypeDBTypes.Varchar
                    RetArray(52) = "Varchar"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.Varchar)
                Case ClassOASProperties.DataTypeDBTypes.NVarchar
                    RetArray(52) = "NVarchar"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.NVarchar)
                Case ClassOASProperties.DataTypeDBTypes.DateTimeData
                    RetArray(52) = "Date/Time"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.DateTime)
                Case ClassOASProperties.DataTypeDBTypes.LongInteger
                    RetArray(52) = "Long"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.Long)
                Case ClassOASProperties.DataTypeDBTypes.ShortInteger
                    RetArray(52) = "Short"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.Short)
                Case ClassOASProperties.DataTypeDBTypes.SByteInteger
                    RetArray(52) = "SByte"
                    Values.Add(ClassOASProperties.DBFieldDataTypes.SByte)
            End Select
            RetArray(53) = adb.DataChangeValueTextLength
            Names.Add("DataChangeValueTextLength")
            Values.Add(adb.DataChangeValueTextLength)
            ' DataChangeTags is written only to the positional array. It has no entry in Names, so
            ' the property form does not include it.
            RetArray(54) = adb.DataChangeTags
            RetArray(55) = adb.AppendYearToCSVFileName
            Names.Add("AppendYearToCSVFileName")
            Values.Add(adb.AppendYearToCSVFileName)
            RetArray(56) = adb.AppendMonthToCSVFileName
            Names.Add("AppendMonthToCSVFileName")
            Values.Add(adb.AppendMonthToCSVFileName)
            RetArray(57) = adb.AppendDayToCSVFileName
            Names.Add("AppendDayToCSVFileName")
            Values.Add(adb.AppendDayToCSVFileName)
            RetArray(58) = adb.DataChangeDeadband
            Names.Add("DataChangeDeadband")
            Values.Add(adb.DataChangeDeadband)
            RetArray(59) = adb.DataChangeTagsWithAlias
            Names.Add("DataChangeTagsWithAlias")
            Values.Add(adb.DataChangeTagsWithAlias)
            RetArray(60) = adb.DisableNewTimeStampCheck
            Names.Add("DisableNewTimeStampCheck")
            Values.Add(adb.DisableNewTimeStampCheck)
            RetArray(61) = adb.CreatePrimaryIndexForEventLogging
            Names.Add("CreatePrimaryIndexForEventLogging")
            Values.Add(adb.CreatePrimaryIndexForEventLogging)
            RetArray(62) = adb.KeepItemsOnScanWhenDisabled
            Names.Add("KeepItemsOnScanWhenDisabled")
            Values.Add(adb.KeepItemsOnScanWhenDisabled)
            RetArray(63) = adb.UseDateAndTimeField
            Names.Add("UseDateAndTimeField")
            Values.Add(adb.UseDateAndTimeField)
            RetArray(64) = adb.UpdateWithQueryString
            Names.Add("UpdateWithQueryString")
            Values.Add(adb.UpdateWithQueryString)
            RetArray(65) = adb.InsertIfQueryRecordsDoNotExist
            Names.Add("InsertIfQueryRecordsDoNotExist")
            Values.Add(adb.InsertIfQueryRecordsDoNotExist)
            RetArray(66) = adb.QueryString
            Names.Add("QueryString")
            Values.Add(adb.QueryString)
            RetArray(67) = adb.UseTagValueForQueryString
            Names.Add("UseTagValueForQueryString")
            Values.Add(adb.UseTagValueForQueryString)
            RetArray(68) = adb.TagForQueryString
            Names.Add("TagForQueryString")
            Values.Add(adb.TagForQueryString)
            RetArray(69) = adb.CreateAndVerifyTable
            Names.Add("CreateAndVerifyTable")
            Values.Add(adb.CreateAndVerifyTable)
            ' Three digital log types are mapped. Each one puts its label in slot 70 and the
            ' matching ClassOASProperties.EventLoggingTypes member in Values, under the same
            ' alignment rule as the earlier Selects.
            Names.Add("EventDrivenDigitalLogType")
            Select Case adb.EventDrivenDigitalLogType
                Case EventDrivenDigitalLogTypes.FalseToTrue
                    RetArray(70) = "FalseToTrue"
                    Values.Add(ClassOASProperties.EventLoggingTypes.False_x_to_x_True)
                Case EventDrivenDigitalLogTypes.TrueToFalse
                    RetArray(70) = "TrueToFalse"
                    Values.Add(ClassOASProperties.EventLoggingTypes.True_x_to_x_False)
                Case EventDrivenDigitalLogTypes.Both
                    RetArray(70) = "Both"
                    Values.Add(ClassOASProperties.EventLoggingTypes.Both)
            End Select
            RetArray(71) = adb.DoNotBufferWhenNullsAreNotAllowedInDatabase
            Names.Add("DoNotBufferWhenNullsAreNotAllowedInDatabase")
            Values.Add(adb.DoNotBufferWhenNullsAreNotAllowedInDatabase)
            RetArray(72) = adb.WriteSingleAfterMultipleWriteFail
            Names.Add("WriteSingleAfterMultipleWriteFail")
            Values.Add(adb.WriteSingleAfterMultipleWriteFail)
            RetArray(73) = adb.MultipleWriteWithTableLock
            Names.Add("MultipleWriteWithTableLock")
            Values.Add(adb.MultipleWriteWithTableLock)
            RetArray(74) = adb.BulkCopyBatchSize
            Names.Add("BulkCopyBatchSize")
            Values.Add(adb.BulkCopyBatchSize)
            RetArray(75) = adb.ConfirmWithSuccessWhenWrittenToBuffer
            Names.Add("ConfirmWithSuccessWhenWrittenToBuffer")
            Values.Add(adb.ConfirmWithSuccessWhenWrittenToBuffer)
            RetArray(76) = adb.MultipleWriteLimit
            Names.Add("MultipleWriteLimit")
            Values.Add(adb.MultipleWriteLimit)
            RetArray(77) = adb.TimeStampOffsetHours
            Names.Add("TimeStampOffsetHours")
            Values.Add(adb.TimeStampOffsetHours)
            RetArray(78) = adb.MultipleWriteWithFireEvents
            Names.Add("MultipleWriteWithFireEvents")
            Values.Add(adb.MultipleWriteWithFireEvents)
            RetArray(79) = adb.DisableLoggingInitialValuesOnActive
            Names.Add("DisableLoggingInitialValuesOnActive")
            Values.Add(adb.DisableLoggingInitialValuesOnActive)
            RetArray(80) = adb.IncludeTimeField
            Names.Add("IncludeTimeField")
            Values.Add(adb.IncludeTimeField)
            RetArray(81) = adb.TimeFieldName
            Names.Add("TimeFieldName")
            Values.Add(adb.TimeFieldName)
            ' Slot 82 is always False and gets no name/value pair. The property form has nothing
            ' at this position.
            RetArray(82) = False
            RetArray(83) = adb.SnapshotTime
            Names.Add("SnapshotTime")
            Values.Add(adb.SnapshotTime)
            RetArray(84) = adb.StoredProcedureLogging
            Names.Add("StoredProcedureLogging")
            Values.Add(adb.StoredProcedureLogging)
            RetArray(85) = adb.IncludeCSVHeader
            Names.Add("IncludeCSVHeader")
            Values.Add(adb.IncludeCSVHeader)
            RetArray(86) = adb.UseGetAppLock
            Names.Add("UseGetAppLock")
            Values.Add(adb.UseGetAppLock)
            RetArray(87) = adb.DoNotBufferOnError
            Names.Add("DoNotBufferOnError")
            Values.Add(adb.DoNotBufferOnError)
            ' WriteDataImmediately is placed only in slot 88 and is absent from the property form.
            RetArray(88) = adb.WriteDataImmediately
            RetArray(89) = adb.DoNotBufferOnPrimaryIndexFailure
            Names.Add("DoNotBufferOnPrimaryIndexFailure")
            Values.Add(adb.DoNotBufferOnPrimaryIndexFailure)
            RetArray(90) = adb.CSVFileNameExtension
            Names.Add("CSVFileNameExtension")
            Values.Add(adb.CSVFileNameExtension)
            RetArray(91) = adb.PerformOPCDeviceRead
            Names.Add("PerformOPCDeviceRead")
            Values.Add(adb.PerformOPCDeviceRead)
            ' Each provider keeps its own port setting, and all of them are returned whichever
            ' provider is selected in DBProvider.
            RetArray(92) = adb.MongoDBPort
            Names.Add("MongoDBPort")
            Values.Add(adb.MongoDBPort)
            RetArray(93) = adb.CassandraPort
            Names.Add("CassandraPort")
            Values.Add(adb.CassandraPort)
            RetArray(94) = adb.PostgreSQLPort
            Names.Add("PostgreSQLPort")
            Values.Add(adb.PostgreSQLPort)
            RetArray(95) = adb.SQLServerPort
            Names.Add("SQLServerPort")
            Values.Add(adb.SQLServerPort)
            RetArray(96) = adb.OraclePort
            Names.Add("OraclePort")
            Values.Add(adb.OraclePort)
            RetArray(97) = adb.mySQLPort
            Names.Add("mySQLPort")
            Values.Add(adb.mySQLPort)
            RetArray(98) = adb.MariaDBPort
            Names.Add("MariaDBPort")
            Values.Add(adb.MariaDBPort)
            RetArray(99) = adb.IncrementTimeWhenMultipleTagsPerField
            Names.Add("IncrementTimeWhenMultipleTagsPerField")
            Values.Add(adb.IncrementTimeWhenMultipleTagsPerField)
            RetArray(100) = adb.DateTimeFieldHighRes
            Names.Add("DateTimeFieldHighRes")
            Values.Add(adb.DateTimeFieldHighRes)
            RetArray(101) = adb.ConvertTimestampsToUTC
            Names.Add("ConvertTimestampsToUTC")
            Values.Add(adb.ConvertTimestampsToUTC)
            RetArray(102) = adb.ConvertTimestampsToLocalTime
            Names.Add("ConvertTimestampsToLocalTime")
            Values.Add(adb.ConvertTimestampsToLocalTime)
            RetArray(103) = adb.InfluxDBPort
            Names.Add("InfluxDBPort")
            Values.Add(adb.InfluxDBPort)
            RetArray(104) = adb.InfluxDBIndexedFields
            Names.Add("InfluxDBIndexedFields")
            Values.Add(adb.InfluxDBIndexedFields)
            RetArray(105) = adb.InfluxDBRetentionTime
            Names.Add("InfluxDBRetentionTime")
            Values.Add(adb.InfluxDBRetentionTime)
            RetArray(106) = adb.ConnectTimeout
            Names.Add("ConnectTimeout")
            Values.Add(adb.ConnectTimeout)
            RetArray(107) = adb.CSVOverwriteFile
            Names.Add("CSVOverwriteFile")
            Values.Add(adb.CSVOverwriteFile)
            ' The positional form gets the text "V1" or "V2", while the property form gets the
            ' VersionTypes member itself, which is the same enum the group stores.
            Names.Add("InfluxDBVersion")
            Select Case adb.InfluxDBVersion
                Case ClassOASProperties.VersionTypes.V1
                    RetArray(108) = "V1"
                    Values.Add(ClassOASProperties.VersionTypes.V1)
                Case ClassOASProperties.VersionTypes.V2
                    RetArray(108) = "V2"
                    Values.Add(ClassOASProperties.VersionTypes.V2)
            End Select
            RetArray(109) = adb.InfluxDBBucket
            Names.Add("InfluxDBBucket")
            Values.Add(adb.InfluxDBBucket)
            RetArray(110) = adb.InfluxDBOrg
            Names.Add("InfluxDBOrg")
            Values.Add(adb.InfluxDBOrg)
            RetArray(111) = adb.InfluxDBUrl
            Names.Add("InfluxDBUrl")
            Values.Add(adb.InfluxDBUrl)
            RetArray(112) = adb.InfluxDBToken
            Names.Add("InfluxDBToken")
            Values.Add(adb.InfluxDBToken)
            RetArray(113) = adb.OracleUseTNSNamesFile
            Names.Add("OracleUseTNSNamesFile")
            Values.Add(adb.OracleUseTNSNamesFile)
            RetArray(114) = adb.OracleTNSNamesFolder
            Names.Add("OracleTNSNamesFolder")
            Values.Add(adb.OracleTNSNamesFolder)
            RetArray(115) = adb.UseTagValueForLoggingRate
            Names.Add("UseTagValueForLoggingRate")
            Values.Add(adb.UseTagValueForLoggingRate)
            RetArray(116) = adb.TagForLoggingRate
            Names.Add("TagForLoggingRate")
            Values.Add(adb.TagForLoggingRate)
            RetArray(117) = adb.LogBooleanTrueAs1
            Names.Add("LogBooleanTrueAs1")
            Values.Add(adb.LogBooleanTrueAs1)
            RetArray(118) = adb.Cluster
            Names.Add("Cluster")
            Values.Add(adb.Cluster)
            RetArray(119) = adb.AccessKey
            Names.Add("AccessKey")
            Values.Add(adb.AccessKey)
            RetArray(120) = adb.SecretKey
            Names.Add("SecretKey")
            Values.Add(adb.SecretKey)
            RetArray(121) = adb.RedshiftPort
            Names.Add("RedshiftPort")
            Values.Add(adb.RedshiftPort)
            RetArray(122) = adb.AmazonRegion
            Names.Add("AmazonRegion")
            Values.Add(adb.AmazonRegion)
            RetArray(123) = adb.Url
            Names.Add("Url")
            Values.Add(adb.Url)
            RetArray(124) = adb.RemoveOldCSVFiles
            Names.Add("RemoveOldCSVFiles")
            Values.Add(adb.RemoveOldCSVFiles)
            RetArray(125) = adb.RemoveOldCSVFilesDays
            Names.Add("RemoveOldCSVFilesDays")
            Values.Add(adb.RemoveOldCSVFilesDays)
            RetArray(126) = adb.WithTimeZone
            Names.Add("WithTimeZone")
            Values.Add(adb.WithTimeZone)
            RetArray(127) = adb.LogWithTimeZone
            Names.Add("LogWithTimeZone")
            Values.Add(adb.LogWithTimeZone)
            RetArray(128) = adb.BulkCopyTimeout
            Names.Add("BulkCopyTimeout")
            Values.Add(adb.BulkCopyTimeout)
            RetArray(129) = adb.Timeout
            Names.Add("Timeout")
            Values.Add(adb.Timeout)
            RetArray(130) = adb.NumberOfRetries
            Names.Add("NumberOfRetries")
            Values.Add(adb.NumberOfRetries)
            RetArray(131) = adb.ReconnectTime
            Names.Add("ReconnectTime")
            Values.Add(adb.ReconnectTime)
            RetArray(132) = adb.RetryWaitTime
            Names.Add("RetryWaitTime")
            Values.Add(adb.RetryWaitTime)
            RetArray(133) = adb.DisableLoggingNullValues
            Names.Add("DisableLoggingNullValues")
            Values.Add(adb.DisableLoggingNullValues)
            RetArray(134) = adb.MongoDBSrv
            Names.Add("MongoDBSrv")
            Values.Add(adb.MongoDBSrv)
            RetArray(135) = adb.EnableSSL
            Names.Add("EnableSSL")
            Values.Add(adb.EnableSSL)
            RetArray(136) = adb.SSLCertificate
            Names.Add("SSLCertificate")
            Values.Add(adb.SSLCertificate)
            RetArray(137) = adb.SSLKey
            Names.Add("SSLKey")
            Values.Add(adb.SSLKey)
            ' Unlike the earlier Selects, the value is added after End Select, so Names and Values
            ' stay aligned for any mode. Only slot 138 depends on a Case matching. The property
            ' form receives the group's mode value directly rather than a translated member.
            Names.Add("MySQLSSLMode")
            Select Case adb.MySQLSSLMode
                Case ClassOASProperties.MySQLSSLModes.None
                    RetArray(138) = "None"
                Case ClassOASProperties.MySQLSSLModes.Preferred
                    RetArray(138) = "Preferred"
                Case ClassOASProperties.MySQLSSLModes.Required
                    RetArray(138) = "Required"
            End Select
            Values.Add(adb.MySQLSSLMode)
            RetArray(139) = adb.TrustServerCertificate
            Names.Add("TrustServerCertificate")
            Values.Add(adb.TrustServerCertificate)
            ' Date_Format and Time_Format occupy 140 and 141, the highest indices written, which
            ' sets the minimum size of DBParameterTypesArray noted above.
            RetArray(140) = adb.Date_Format
            Names.Add("Date_Format")
            Values.Add(adb.Date_Format)
            RetArray(141) = adb.Time_Format
            Names.Add("Time_Format")
            Values.Add(adb.Time_Format)

            ' The status is set before the payload is built. If the conversion below throws, the
            ' outer Catch overwrites it with "Error", so "Success" is never returned alongside a
            ' failed payload.
            ReturnArray(0) = "Success"
            ' Version 2 or higher returns the name/value form. Any lower value, including 0 or a
            ' negative number, returns the positional array.
            If Version >= 2 Then
                Dim AProperties = New ClassOASProperties
                Dim AProp As List(Of ClassProperty) = New List(Of ClassProperty)
                ' The loop walks Names by index and reads Values at the same index, relying on the
                ' alignment kept above. Each pair becomes one ClassProperty, in the order the
                ' settings were read.
                For i As Integer = 0 To Names.Count - 1
                    Dim AProp1 As New ClassProperty
                    AProp1.PropName = Names(i)
                    ' AmazonRegion is the one setting sent as an enumeration.
                    ' CreateDelayedEnumProp builds a new property from the name, the list returned
                    ' by localGetAmazonRegions and the current value. That new property replaces
                    ' the ClassProperty created above rather than filling it in.
                    If AProp1.PropName = "AmazonRegion" Then
                        Dim Values1() As String = localGetAmazonRegions()
                        AProp1 = AProperties.CreateDelayedEnumProp(AProp1.PropName, Values1, Values(i))
                    Else
                        AProp1.PropValue = Values(i)
                    End If
                    AProp.Add(AProp1)
                Next
                ' ConvertPropertiesToArray turns the property list into the returned payload. This
                ' is the only place ConvertPropertiesVersion and UseProtobuf are used.
                ReturnArray(1) = AProperties.ConvertPropertiesToArray(AProp, ConvertPropertiesVersion, UseProtobuf)
            Else
                ' Versions below 2 get the positional array as built. This includes slots 54, 82
                ' and 88, which have no counterpart in the property form.
                ReturnArray(1) = RetArray
            End If
            Return ReturnArray
        Catch ex As Exception
            ' This catches anything thrown while reading the group or building either payload,
            ' such as an out-of-range index or a failed conversion, and replaces both slots with a
            ' generic error. The exception text reaches only the log, and only when m_LogErrors is
            ' set.
            If m_LogErrors Then LogError("ModuleCommon: localGetDB_Parameter_Values: Main Exception: " & ex.Message)
            ReturnArray(0) = "Error"
            ReturnArray(1) = "Error obtaining Data Logging parameter values"
            Return ReturnArray
        End Try
    End Function

End Class
