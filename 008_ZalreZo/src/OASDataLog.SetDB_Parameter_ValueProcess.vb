' Applies one named setting to a logging configuration object (ClassDB), taking the raw value from
' a caller and converting it to the type that property expects. A single Select on the parameter
' name routes each value. Most cases are a direct cast and assignment. A few map display strings
' onto enumerations and depend on the format version passed in. The "DBFields" case rebuilds the
' whole field list from a packed object array, keeping, updating, adding and dropping fields by
' name.
Imports System.Threading

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Bson

Partial Class OASDataLog
    ''' <summary>
    ''' Returns True only when the "Name" case gets a value that differs from DB.Name. Every other
    ''' recognised parameter returns False. An unrecognised one leaves by Exit Function and also
    ''' returns False, the Boolean default. Version tells the enumeration cases which string
    ''' spellings to expect: version 2 and above use spaced display text such as "Event Driven", and
    ''' lower versions use compact names such as "EventDriven".
    ''' </summary>
    Private Shared Function SetDB_Parameter_ValueProcess(ParameterType As String, Value As Object, ByRef DB As ClassDB, Version As Integer) As Boolean
        Try
            ' Only the "Name" branch sets this. If a later step in that branch throws, the inner
            ' handler still falls through to return whatever has been stored here.
            Dim Ouput As Boolean = False

            ' The inner handler logs a failed cast or lookup for the named parameter and then
            ' returns the current flag instead of False. This lets the "Name" case report a change
            ' even if its assignment fails.
            Try
                ' Matching is exact and case-sensitive. A parameter name spelled any other way
                ' reaches Case Else and changes nothing.
                Select Case ParameterType
                    Case "Name"

                        ' The comparison runs before the assignment so the return value reflects
                        ' whether the name really changed. Assigning the same name again returns
                        ' False.
                        If CStr(Value) <> DB.Name Then
                            Ouput = True
                        End If
                        DB.Name = CStr(Value)
                    ' Value is an Object() laid out as [version, count N, N names, N tags, N type
                    ' names, N text lengths, then N insert-only flags from version 3]. For N = 2
                    ' at version 3, the names sit at indices 2–3, tags at 4–5, types at 6–7,
                    ' lengths at 8–9 and flags at 10–11, which is 2 + 5N = 12 items. At versions 1
                    ' and 2 the array has 2 + 4N items.
                    Case "DBFields"
                        'dim the DB name
                        If Value Is Nothing Then Exit Select

                        ' handle the new db field settings
                        Dim DBFieldNames() As String = {}
                        ' Not used when VersionNumber is 2 or above. At version 1 it is
                        ' reallocated for each field so that each field gets its own one-element
                        ' tag array.
                        Dim DBFieldTagNames() As String = {}
                        Dim DBFieldTags() As Array = {}
                        Dim DBFieldDataTypes() As ClassOASProperties.DataTypeDBTypes = {}
                        Dim DBFieldTextLength() As Integer = {}
                        Dim DBFieldInsertOnly() As Boolean = {}

                        ' get the version
                        Dim arr() As Object = CType(Value, Object())
                        ' This is the packed array's own layout version, separate from the Version
                        ' parameter used by the enumeration cases further down.
                        Dim VersionNumber As Integer = CType(arr(0), Integer)
                        Dim Indx As Integer = 1
                        Dim StartIndx As Integer

                        ' get the size
                        Dim FieldSize As Integer = CType(arr(1), Integer)
                        ' The per-field arrays are sized and filled only when the layout version
                        ' is at least 1. Otherwise they stay empty, and only a count of 0 matches
                        ' them. A count of 0 with any layout version leaves DB.DBFields as an
                        ' empty array after the merge below.
                        If VersionNumber >= 1 Then

                            ' redim the arrays
                            ReDim DBFieldNames(FieldSize - 1)
                            ' DBFieldTagNames is not resized here. At version 2 and above each tag
                            ' entry comes whole from the packed array, and at version 1 it is
                            ' built per field in the loop further down.
                            ReDim DBFieldTags(FieldSize - 1)
                            ReDim DBFieldDataTypes(FieldSize - 1)
                            ReDim DBFieldTextLength(FieldSize - 1)
                            ReDim DBFieldInsertOnly(FieldSize - 1)

                            ' get the DBFieldNames
                            StartIndx = 2
                            ' StartIndx runs as one cursor through all the sections in turn. After
                            ' this loop it points at the first tag entry, index 2 + N.
                            For Indx = 0 To FieldSize - 1
                                DBFieldNames(Indx) = CType(arr(StartIndx), String)
                                StartIndx += 1
                            Next Indx

                            ' From layout version 2, each field's tags arrive as an array of their
                            ' own, which lets one field carry several tags. Later they are cast to
                            ' String(), so each element must be a string array or the update below
                            ' throws.
                            If VersionNumber >= 2 Then

                                For Indx = 0 To FieldSize - 1
                                    DBFieldTags(Indx) = CType(arr(StartIndx), Array)
                                    StartIndx += 1
                                Next Indx
                            Else
                                ' Layout version 1 stores a single tag name per field as a plain
                                ' string. It is wrapped in a one-element array so the later
                                ' String() cast works the same way for both layouts.
                                For Indx = 0 To FieldSize - 1
                                    ' ReDim without Preserve allocates a fresh array on each pass.
                                    ' Without it, every field would end up sharing the same array
                                    ' object and would show the last tag read.
                                    ReDim DBFieldTagNames(0)
                                    DBFieldTagNames(0) = CType(arr(StartIndx), String)
                                    StartIndx += 1
                                    DBFieldTags(Indx) = DBFieldTagNames
                                Next Indx
                            End If

                            ' get the DBFieldDataTypes
                            For Indx = 0 To FieldSize - 1
                                ' Double is set first as the fallback, so a type name not listed
                                ' below, such as "Decimal", leaves the field as DoubleFloatData
                                ' instead of failing. "Char" shares the string type, and
                                ' "Date/Time" and "DateTime" both map to the date type.
                                DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                Dim TempType As String = arr(StartIndx).ToString
                                Select Case TempType
                                    Case "Boolean"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.BooleanData
                                    Case "Double"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                    Case "Single"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.SingleFloatData
                                    Case "Integer"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.IntegerData
                                    Case "String", "Char"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.StringData
                                    Case "NChar"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.NChar
                                    Case "Varchar"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.Varchar
                                    Case "NVarchar"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.NVarchar
                                    Case "Date/Time", "DateTime"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.DateTimeData
                                    Case "Long"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.LongInteger
                                    Case "Short"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.ShortInteger
                                    Case "SByte"
                                        DBFieldDataTypes(Indx) = ClassOASProperties.DataTypeDBTypes.SByteInteger
                                End Select
                                ' The cursor moves forward whether or not the type name matched,
                                ' which keeps the following text-length section aligned.
                                StartIndx += 1
                            Next Indx
                            ' this should not break, there is a compiler warning for a bad cast
                            For Indx = 0 To FieldSize - 1
                                ' With N = 2 at layout version 3, this reads indices 8 and 9, and
                                ' the cursor leaves the loop at 10, the first insert-only flag.
                                DBFieldTextLength(Indx) = CType(arr(StartIndx), Integer)
                                StartIndx += 1
                            Next Indx
                            ' Only layout version 3 and above carry insert-only flags. Older
                            ' layouts end after the text lengths, so their fields default to False
                            ' instead of reading past the end of the array.
                            If VersionNumber >= 3 Then
                                ' this should not break, there is a compiler warning for a bad cast
                                For Indx = 0 To FieldSize - 1
                                    DBFieldInsertOnly(Indx) = CType(arr(StartIndx), Boolean)
                                    StartIndx += 1
                                Next Indx
                            Else
                                For Indx = 0 To FieldSize - 1
                                    DBFieldInsertOnly(Indx) = False
                                Next Indx
                            End If
                        End If

                        ' first step is to put everything in a list so we can do updates and inserts
                        Dim OASDBFieldHashList As New Dictionary(Of String, Object)
                        ' This keeps the key order separately, because the dictionary is used only
                        ' for lookup by field name. The final array order comes from this list,
                        ' which is refilled later in the incoming order.
                        Dim OASDBFieldHashKeys As New List(Of Object)
                        Dim FieldDelete As New List(Of Object)
                        ' Existing fields are indexed by DBFieldName. If two existing fields share
                        ' a name, only the first one found is kept and any later one is dropped
                        ' from the rebuilt list.
                        For Each Field As ClassDBField In DB.GetCopyOfExistingFields
                            If OASDBFieldHashList.ContainsKey(Field.DBFieldName) = False Then
                                OASDBFieldHashList.Add(Field.DBFieldName, Field)
                                OASDBFieldHashKeys.Add(Field.DBFieldName)
                            End If
                        Next
                        ' first determine which fields need to be deleted
                        For Each Key As String In OASDBFieldHashKeys
                            ' now check if the key exists in the newly passed in DBFields
                            Dim Found As Boolean = False
                            ' This is a linear search of the incoming names for each existing key,
                            ' so the cost grows with the product of the two field counts. The
                            ' comparison is case-sensitive, so "Temp" and "temp" count as
                            ' different fields.
                            For Y As Integer = 0 To DBFieldNames.Length - 1
                                ' if the field exists then update it, if it does not then add it
                                If CStr(DBFieldNames(Y)) = Key Then
                                    Found = True
                                    Exit For
                                End If
                            Next Y
                            ' An existing field whose name is absent from the incoming names is
                            ' queued for removal. It is then left out of the rebuilt array below.
                            If Found = False Then
                                FieldDelete.Add(Key)
                            End If
                        Next Key

                        ' delete all of the neceessary fields
                        For Each Key As String In FieldDelete
                            ' The ContainsKey guard makes the removal tolerant of a key that is
                            ' already gone. The keys here all come from the dictionary itself.
                            If OASDBFieldHashList.ContainsKey(Key) = True Then
                                OASDBFieldHashList.Remove(Key)
                            End If
                        Next


                        ' The key list is cleared and refilled in incoming order, so the final
                        ' array follows the order of the names in Value, not the order of the
                        ' existing fields.
                        OASDBFieldHashKeys.Clear()

                        ' now update the current fields with the new settings, this includes a new Tag list
                        For Y As Integer = 0 To FieldSize - 1
                            Dim TempField As ClassDBField

                            ' if the field exists then update it, if it does not then add it
                            If OASDBFieldHashList.ContainsKey(DBFieldNames(Y)) = True Then
                                TempField = CType(OASDBFieldHashList(DBFieldNames(Y)), ClassDBField)

                                ' This cast needs DBFieldTags(Y) to be a String array. At layout
                                ' version 1 it always is, and at version 2 and above it depends on
                                ' what the caller packed.
                                TempField.Tags = CType(DBFieldTags(Y), String())

                                TempField.DataType = DBFieldDataTypes(Y)
                                TempField.TextLength = DBFieldTextLength(Y)
                                TempField.InsertOnly = DBFieldInsertOnly(Y)
                            Else
                                ' A name not seen before gets a new field built from the same
                                ' parsed values. It is added to the dictionary so that a repeat of
                                ' that name later in the list finds it.
                                TempField = New ClassDBField(DBFieldNames(Y), CType(DBFieldTags(Y), String()), DBFieldDataTypes(Y), DBFieldTextLength(Y), DBFieldInsertOnly(Y))
                                OASDBFieldHashList.Add(TempField.DBFieldName, TempField)
                            End If

                            ' keep add the key in order so I deal with the order correctly
                            OASDBFieldHashKeys.Add(TempField.DBFieldName)
                        Next Y

                        ' put the list back into the array
                        Dim XIndx1 As Integer = 0
                        ' The array is sized from the refilled key list, so it holds exactly the
                        ' incoming entries. With a count of 0, the bound is -1 and the array is
                        ' empty.
                        Dim TempDBFields(OASDBFieldHashKeys.Count - 1) As ClassDBField

                        For Each Key As String In OASDBFieldHashKeys
                            Dim TempField As ClassDBField = CType(OASDBFieldHashList(Key), ClassDBField)
                            TempDBFields(XIndx1) = TempField
                            XIndx1 += 1
                        Next Key

                        ' DB.DBFields is replaced only after the whole new array is built. An
                        ' exception at any earlier step leaves the property pointing at its
                        ' previous array.
                        DB.DBFields = TempDBFields
                    Case "LoggingType"
                        ' At version 2 and above, spaced display text is expected. "Data Change"
                        ' and "Data Change Narrow" both select the narrow mode, and "Data Change
                        ' Row" and "Data Change Wide" both select the row mode. Any other text
                        ' leaves LoggingType unchanged.
                        If Version >= 2 Then
                            Select Case Value.ToString
                                Case "Continuous"
                                    DB.LoggingType = LoggingTypeTypes.Continuous
                                Case "Event Driven"
                                    DB.LoggingType = LoggingTypeTypes.EventDriven
                                Case "Specific Time of Day"
                                    DB.LoggingType = LoggingTypeTypes.SpecificTimeOfDay
                                Case "Data Change", "Data Change Narrow"
                                    DB.LoggingType = LoggingTypeTypes.DataChangeNarrow
                                Case "Merlin"
                                    DB.LoggingType = LoggingTypeTypes.Merlin
                                Case "Data Change Row", "Data Change Wide"
                                    DB.LoggingType = LoggingTypeTypes.DataChangeRow
                                Case "Snapshot"
                                    DB.LoggingType = LoggingTypeTypes.Snapshot
                                Case "Continuous Narrow"
                                    DB.LoggingType = LoggingTypeTypes.ContinuousNarrow
                                Case "Event Driven Narrow"
                                    DB.LoggingType = LoggingTypeTypes.EventDrivenNarrow
                            End Select
                        Else
                            ' The compact spellings below version 2 map to the same enumeration
                            ' values, with the same aliasing for the data-change modes.
                            Select Case Value.ToString
                                Case "Continuous"
                                    DB.LoggingType = LoggingTypeTypes.Continuous
                                Case "EventDriven"
                                    DB.LoggingType = LoggingTypeTypes.EventDriven
                                Case "SpecificTimeOfDay"
                                    DB.LoggingType = LoggingTypeTypes.SpecificTimeOfDay
                                Case "DataChange", "DataChangeNarrow"
                                    DB.LoggingType = LoggingTypeTypes.DataChangeNarrow
                                Case "Merlin"
                                    DB.LoggingType = LoggingTypeTypes.Merlin
                                Case "DataChangeRow", "DataChangeWide"
                                    DB.LoggingType = LoggingTypeTypes.DataChangeRow
                                Case "Snapshot"
                                    DB.LoggingType = LoggingTypeTypes.Snapshot
                                Case "ContinuousNarrow"
                                    DB.LoggingType = LoggingTypeTypes.ContinuousNarrow
                                Case "EventDrivenNarrow"
                                    DB.LoggingType = LoggingTypeTypes.EventDrivenNarrow
                            End Select
                        End If
                    Case "LoggingRate"
                        ' CType from Object uses VB conversion rules, so a numeric string such as
                        ' "2.5" also converts. A string that cannot be parsed throws, and the
                        ' inner handler logs it.
                        DB.LoggingRate = CType(Value, Double)
                    Case "UseTagValueForLoggingRate"
                        DB.UseTagValueForLoggingRate = CType(Value, Boolean)
                    Case "TagForLoggingRate"
                        DB.TagForLoggingRate = CStr(Value)
                    Case "SnapshotTime"
                        DB.SnapshotTime = CDbl(Value)
                    Case "LoggingActive"
                        ' For the Boolean cases, a Nothing value converts to False and a numeric
                        ' value is True when it is nonzero. These cases all follow the same VB
                        ' conversion rules.
                        DB.LoggingActive = CType(Value, Boolean)
                    Case "PerformOPCDeviceRead"
                        DB.PerformOPCDeviceRead = CType(Value, Boolean)
                    Case "UseTagValueToActivateLogging"
                        DB.UseTagValueToActivateLogging = CType(Value, Boolean)
                    Case "TagForActivateLogging"
                        DB.TagForActivateLogging = CStr(Value)
                    Case "TagForEventDrivenLogging"
                        DB.TagForEventDrivenLogging = CStr(Value)
                    Case "DateTimeFieldName"
                        DB.DateTimeFieldName = CStr(Value)
                    Case "DateTimeFieldHighRes"
                        DB.DateTimeFieldHighRes = CType(Value, Boolean)
                    Case "WithTimeZone"
                        DB.WithTimeZone = CType(Value, Boolean)
                    Case "LogWithTimeZone"
                        DB.LogWithTimeZone = CType(Value, Boolean)
                    Case "ConvertTimestampsToUTC"
                        DB.ConvertTimestampsToUTC = CType(Value, Boolean)
                    Case "ConvertTimestampsToLocalTime"
                        DB.ConvertTimestampsToLocalTime = CType(Value, Boolean)
                    Case "Date_Format"
                        DB.Date_Format = CStr(Value)
                    Case "Time_Format"
                        DB.Time_Format = CStr(Value)
                    Case "IncludeTimeField"
                        DB.IncludeTimeField = CType(Value, Boolean)
                    Case "TimeFieldName"
                        DB.TimeFieldName = CStr(Value)
                    Case "UseMilliSecondFieldName"
                        DB.UseMilliSecondFieldName = CType(Value, Boolean)
                    Case "MilliSecondFieldName"
                        DB.MilliSecondFieldName = CStr(Value)
                    Case "UseMicroSecondFieldName"
                        DB.UseMicroSecondFieldName = CType(Value, Boolean)
                    Case "MicroSecondFieldName"
                        DB.MicroSecondFieldName = CStr(Value)
                    Case "UseNanoSecondFieldName"
                        DB.UseNanoSecondFieldName = CType(Value, Boolean)
                    Case "NanoSecondFieldName"
                        DB.NanoSecondFieldName = CStr(Value)
                    Case "DataChangeTagFieldName"
                        DB.DataChangeTagFieldName = CStr(Value)
                    Case "DataChangeValueFieldName"
                        DB.DataChangeValueFieldName = CStr(Value)
                    Case "DataChangeValueDataType"
                        ' The mapping is the same as the per-field type mapping in the DBFields
                        ' case, except that there is no Double fallback here. An unlisted type
                        ' name leaves DataChangeValueDataType as it was.
                        Dim TempDataChangeDataType As String = Value.ToString
                        Select Case TempDataChangeDataType
                            Case "Boolean"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.BooleanData
                            Case "Double"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                            Case "Single"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.SingleFloatData
                            Case "Integer"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.IntegerData
                            Case "String", "Char"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.StringData
                            Case "NChar"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.NChar
                            Case "Varchar"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.Varchar
                            Case "NVarchar"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.NVarchar
                            Case "Date/Time", "DateTime"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.DateTimeData
                            Case "Long"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.LongInteger
                            Case "Short"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.ShortInteger
                            Case "SByte"
                                DB.DataChangeValueDataType = ClassOASProperties.DataTypeDBTypes.SByteInteger
                        End Select
                    Case "DataChangeValueTextLength"
                        ' For the Integer cases, a Nothing value converts to 0. A fractional value
                        ' is rounded by VB's banker's rounding, so 2.5 becomes 2.
                        DB.DataChangeValueTextLength = CType(Value, Integer)
                    Case "DataChangeDeadband"
                        DB.DataChangeDeadband = CType(Value, Double)
                    Case "IncrementTimeWhenMultipleTagsPerField"
                        DB.IncrementTimeWhenMultipleTagsPerField = CDbl(Value)
                    Case "DisableNewTimeStampCheck"
                        DB.DisableNewTimeStampCheck = CType(Value, Boolean)
                    Case "DoNotBufferWhenNullsAreNotAllowedInDatabase"
                        DB.DoNotBufferWhenNullsAreNotAllowedInDatabase = CType(Value, Boolean)
                    Case "DoNotBufferOnError"
                        DB.DoNotBufferOnError = CType(Value, Boolean)
                    Case "WriteDataImmediately"
                        DB.WriteDataImmediately = CType(Value, Boolean)
                    Case "DoNotBufferOnPrimaryIndexFailure"
                        DB.DoNotBufferOnPrimaryIndexFailure = CType(Value, Boolean)
                    Case "WriteSingleAfterMultipleWriteFail"
                        DB.WriteSingleAfterMultipleWriteFail = CType(Value, Boolean)
                    Case "StoredProcedureLogging"
                        DB.StoredProcedureLogging = CType(Value, Boolean)
                    Case "UseGetAppLock"
                        DB.UseGetAppLock = CType(Value, Boolean)
                    Case "MultipleWriteWithTableLock"
                        DB.MultipleWriteWithTableLock = CType(Value, Boolean)
                    Case "MultipleWriteWithFireEvents"
                        DB.MultipleWriteWithFireEvents = CType(Value, Boolean)
                    Case "BulkCopyBatchSize"
                        DB.BulkCopyBatchSize = CType(Value, Integer)
                    Case "BulkCopyTimeout"
                        DB.BulkCopyTimeout = CType(Value, Integer)
                    Case "Timeout"
                        ' CInt, like CType to Integer, throws OverflowException when the value is
                        ' outside the Int32 range. The inner handler catches and logs that.
                        DB.Timeout = CInt(Value)
                    Case "NumberOfRetries"
                        DB.NumberOfRetries = CInt(Value)
                    Case "ReconnectTime"
                        DB.ReconnectTime = CInt(Value)
                    Case "RetryWaitTime"
                        DB.RetryWaitTime = CDbl(Value)
                    Case "MultipleWriteLimit"
                        DB.MultipleWriteLimit = CInt(Value)
                    Case "TimeStampOffsetHours"
                        DB.TimeStampOffsetHours = CInt(Value)
                    Case "CreatePrimaryIndexForEventLogging"
                        DB.CreatePrimaryIndexForEventLogging = CType(Value, Boolean)
                    Case "KeepItemsOnScanWhenDisabled"
                        DB.KeepItemsOnScanWhenDisabled = CType(Value, Boolean)
                    Case "DisableLoggingInitialValuesOnActive"
                        DB.DisableLoggingInitialValuesOnActive = CType(Value, Boolean)
                    Case "DisableLoggingNullValues"
                        DB.DisableLoggingNullValues = CType(Value, Boolean)
                    Case "DataChangeTags"
                        ' Value must already be a String array, because CType to String() does not
                        ' turn a single string into an array.
                        DB.DataChangeTags = CType(Value, String())
                    Case "DataChangeTagsWithAlias"
                        DB.DataChangeTagsWithAlias = CType(Value, String())
                    Case "CreateOnlyOneRecord"
                        DB.CreateOnlyOneRecord = CType(Value, Boolean)
                    Case "TimeOfDayToLogData"
                        If Version >= 2 Then
                            ' At version 2 and above, the value arrives as a Date, and only its
                            ' time of day is kept. A value of 3:15 PM on any date becomes a
                            ' TimeSpan of 15:15:00.
                            Dim DateTemp As Date = CType(Value, Date)
                            Value = DateTemp.TimeOfDay
                        Else
                            ' Below version 2, only a String value is parsed here. Any other type,
                            ' such as a TimeSpan already, goes straight to the TimeSpan cast
                            ' below.
                            If Value.GetType Is GetType(String) Then
                                ' convert the string to a timespan
                                Dim MyStringArray() As String
                                Dim MyTimeSpan As TimeSpan
                                Dim Hours As Integer = 0
                                Dim Minutes As Integer = 0
                                Dim Seconds As Integer = 0

                                Try
                                    ' we should get a string like 15:00:00
                                    MyStringArray = CStr(Value).Split(":")
                                    ' The parts are read positionally and each one is optional.
                                    ' "15" gives 15:00:00, "15:30" gives 15:30:00, and "15:30:45"
                                    ' gives 15:30:45.
                                    If MyStringArray.GetLength(0) > 0 Then
                                        Hours = Convert.ToInt32(MyStringArray(0))
                                    End If
                                    If MyStringArray.GetLength(0) > 1 Then
                                        Minutes = Convert.ToInt32(MyStringArray(1))
                                    End If
                                    If MyStringArray.GetLength(0) > 2 Then
                                        Seconds = Convert.ToInt32(MyStringArray(2))
                                    End If

                                    ' The parts are added rather than range-checked. "25:00:00"
                                    ' becomes one day and one hour, and "0:90" becomes 01:30:00.
                                    MyTimeSpan = TimeSpan.FromHours(Hours)
                                    MyTimeSpan = MyTimeSpan.Add(TimeSpan.FromMinutes(Minutes))
                                    MyTimeSpan = MyTimeSpan.Add(TimeSpan.FromSeconds(Seconds))
                                Catch ex As Exception
                                    ' Any text that fails to parse, such as "3 pm", becomes
                                    ' midnight instead of raising, so the setting is still
                                    ' assigned.
                                    MyTimeSpan = TimeSpan.FromHours(0)
                                End Try

                                ' Value is passed ByVal, so replacing it with the parsed TimeSpan
                                ' affects only this call.
                                Value = MyTimeSpan
                            End If
                        End If
                        ' Both branches leave a TimeSpan in Value before this cast, except when a
                        ' pre-version-2 value is a non-String type that is not a TimeSpan. In that
                        ' case the cast throws and the inner handler logs it.
                        DB.TimeOfDayToLogData = CType(Value, TimeSpan)
                    Case "SetDateAndTimeToPreviousDay"
                        DB.SetDateAndTimeToPreviousDay = CBool(Value)
                    Case "RemoveOldData"
                        DB.RemoveOldData = CType(Value, Boolean)
                    Case "RemoveOldDataDays"
                        DB.RemoveOldDataDays = CInt(Value)
                    Case "RemoveOldCSVFiles"
                        DB.RemoveOldCSVFiles = CType(Value, Boolean)
                    Case "RemoveOldCSVFilesDays"
                        DB.RemoveOldCSVFilesDays = CInt(Value)
                    Case "LogToCSV"
                        DB.LogToCSV = CType(Value, Boolean)
                    Case "AppendYearToCSVFileName"
                        DB.AppendYearToCSVFileName = CType(Value, Boolean)
                    Case "AppendMonthToCSVFileName"
                        DB.AppendMonthToCSVFileName = CType(Value, Boolean)
                    Case "AppendDayToCSVFileName"
                        DB.AppendDayToCSVFileName = CType(Value, Boolean)
                    Case "AppendDateToCSVFileName"
                        DB.AppendDateToCSVFileName = CType(Value, Boolean)
                    Case "AppendHourToCSVFileName"
                        DB.AppendHourToCSVFileName = CType(Value, Boolean)
                    Case "AppendMinuteToCSVFileName"
                        DB.AppendMinuteToCSVFileName = CType(Value, Boolean)
                    Case "IncludeCSVHeader"
                        DB.IncludeCSVHeader = CType(Value, Boolean)
                    Case "CSVFileNameExtension"
                        DB.CSVFileNameExtension = CStr(Value)
                    Case "CSVOverwriteFile"
                        DB.CSVOverwriteFile = CType(Value, Boolean)
                    Case "LogBooleanTrueAs1"
                        DB.LogBooleanTrueAs1 = CType(Value, Boolean)
                    Case "PathForCSVFileName"
                        DB.PathForCSVFileName = CStr(Value)
                    Case "UseTagValueToChangePathForCSVFileName"
                        DB.UseTagValueToChangePathForCSVFileName = CType(Value, Boolean)
                    Case "TagForPathForCSVFileName"
                        DB.TagForPathForCSVFileName = CStr(Value)
                    Case "CSVFileName"
                        DB.CSVFileName = CStr(Value)
                    Case "UseTagValueToChangeCSVFileName"
                        DB.UseTagValueToChangeCSVFileName = CType(Value, Boolean)
                    Case "TagForCSVFileName"
                        DB.TagForCSVFileName = CStr(Value)
                    Case "LogToDB"
                        DB.LogToDB = CType(Value, Boolean)
                    Case "DBProvider"
                        ' At version 2 and above, both the spaced display name and the "_x_" form
                        ' are accepted for the two SQL Server entries. Any other text leaves
                        ' DBProvider unchanged.
                        If Version >= 2 Then
                            Select Case Value.ToString
                                Case "SQL Server MDSE", "SQL_x_Server_x_MDSE"
                                    DB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE
                                Case "SQL Server", "SQL_x_Server"
                                    DB.DBProvider = DBProviderTypes.SQLServer
                                Case "MS Access"
                                    DB.DBProvider = DBProviderTypes.MSAccess
                                Case "Oracle"
                                    DB.DBProvider = DBProviderTypes.Oracle
                                Case "ODBC"
                                    DB.DBProvider = DBProviderTypes.ODBC
                                Case "mySQL"
                                    DB.DBProvider = DBProviderTypes.mySQL
                                Case "MSMQ"
                                    DB.DBProvider = DBProviderTypes.MSMQ
                                Case "MongoDB"
                                    DB.DBProvider = DBProviderTypes.MongoDB
                                Case "Cassandra"
                                    DB.DBProvider = DBProviderTypes.Cassandra
                                Case "PostgreSQL"
                                    DB.DBProvider = DBProviderTypes.PostgreSQL
                                Case "MariaDB"
                                    DB.DBProvider = DBProviderTypes.MariaDB
                                Case "SQLite"
                                    DB.DBProvider = DBProviderTypes.SQLite
                                Case "InfluxDB"
                                    DB.DBProvider = DBProviderTypes.InfluxDB
                                Case "Redshift"
                                    DB.DBProvider = DBProviderTypes.Redshift
                                Case "Firebase"
                                    DB.DBProvider = DBProviderTypes.Firebase
                            End Select
                        Else
                            ' Below version 2, the compact names spelled like the enumeration
                            ' members are expected. "MSAccess" is the only Access spelling
                            ' accepted in this branch.
                            Select Case Value.ToString
                                Case "MSAccess"
                                    DB.DBProvider = DBProviderTypes.MSAccess
                                Case "ODBC"
                                    DB.DBProvider = DBProviderTypes.ODBC
                                Case "Oracle"
                                    DB.DBProvider = DBProviderTypes.Oracle
                                Case "SQLServerDesktop_MDSE"
                                    DB.DBProvider = DBProviderTypes.SQLServerDesktop_MDSE
                                Case "SQLServer"
                                    DB.DBProvider = DBProviderTypes.SQLServer
                                Case "mySQL"
                                    DB.DBProvider = DBProviderTypes.mySQL
                                Case "MSMQ"
                                    DB.DBProvider = DBProviderTypes.MSMQ
                                Case "MongoDB"
                                    DB.DBProvider = DBProviderTypes.MongoDB
                                Case "Cassandra"
                                    DB.DBProvider = DBProviderTypes.Cassandra
                                Case "PostgreSQL"
                                    DB.DBProvider = DBProviderTypes.PostgreSQL
                                Case "MariaDB"
                                    DB.DBProvider = DBProviderTypes.MariaDB
                                Case "SQLite"
                                    DB.DBProvider = DBProviderTypes.SQLite
                                Case "InfluxDB"
                                    DB.DBProvider = DBProviderTypes.InfluxDB
                                Case "Redshift"
                                    DB.DBProvider = DBProviderTypes.Redshift
                                Case "Firebase"
                                    DB.DBProvider = DBProviderTypes.Firebase
                            End Select
                        End If
                    Case "DBServerName"
                        DB.DBServerName = CStr(Value)
                    Case "DatabaseName"
                        DB.DatabaseName = CStr(Value)
                    Case "TableName"
                        DB.TableName = CStr(Value)
                    Case "UseWinNTAuthentication"
                        DB.UseWinNTAuthentication = CType(Value, Boolean)
                    Case "TrustServerCertificate"
                        DB.TrustServerCertificate = CType(Value, Boolean)
                    Case "MySQLSSLMode"
                        ' This mapping does not depend on Version. Text other than the three
                        ' listed modes leaves MySQLSSLMode unchanged.
                        Select Case Value.ToString
                            Case "None"
                                DB.MySQLSSLMode = ClassOASProperties.MySQLSSLModes.None
                            Case "Preferred"
                                DB.MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Preferred
                            Case "Required"
                                DB.MySQLSSLMode = ClassOASProperties.MySQLSSLModes.Required
                        End Select
                    Case "ConnectTimeout"
                        DB.ConnectTimeout = CType(Value, Integer)
                    Case "DBUserName"
                        DB.DBUserName = CStr(Value)
                    Case "DBPassword"
                        DB.DBPassword = CStr(Value)
                    Case "UseTagValueForDBServerName"
                        DB.UseTagValueForDBServerName = CType(Value, Boolean)
                    Case "TagForDBServerName"
                        DB.TagForDBServerName = CStr(Value)
                    Case "UseTagValueForDatabaseName"
                        DB.UseTagValueForDatabaseName = CType(Value, Boolean)
                    Case "TagForDatabaseName"
                        DB.TagForDatabaseName = CStr(Value)
                    Case "UseTagValueForTableName"
                        DB.UseTagValueForTableName = CType(Value, Boolean)
                    Case "TagForTableName"
                        DB.TagForTableName = CStr(Value)
                    Case "CSVSeparatorCharacter"
                        DB.CSVSeparatorCharacter = CStr(Value)
                    Case "UseTagValueForConfirmation"
                        DB.UseTagValueForConfirmation = CType(Value, Boolean)
                    Case "TagForConfirmation"
                        DB.TagForConfirmation = CStr(Value)
                    Case "UseTagValueForErrors"
                        DB.UseTagValueForErrors = CType(Value, Boolean)
                    Case "TagForErrors"
                        DB.TagForErrors = CStr(Value)
                    Case "ConfirmWithSuccessWhenWrittenToBuffer"
                        DB.ConfirmWithSuccessWhenWrittenToBuffer = CType(Value, Boolean)
                    Case "UseDateAndTimeField"
                        DB.UseDateAndTimeField = CType(Value, Boolean)
                    Case "UpdateWithQueryString"
                        DB.UpdateWithQueryString = CType(Value, Boolean)
                    Case "InsertIfQueryRecordsDoNotExist"
                        DB.InsertIfQueryRecordsDoNotExist = CType(Value, Boolean)
                    Case "QueryString"
                        DB.QueryString = CStr(Value)
                    Case "UseTagValueForQueryString"
                        DB.UseTagValueForQueryString = CType(Value, Boolean)
                    Case "TagForQueryString"
                        DB.TagForQueryString = CStr(Value)
                    Case "CreateAndVerifyTable"
                        DB.CreateAndVerifyTable = CType(Value, Boolean)
                    Case "EventDrivenDigitalLogType"
                        ' The same three trigger modes are accepted in both branches. Only the
                        ' spelling differs: "False to True" at version 2 and above, "FalseToTrue"
                        ' below.
                        If Version >= 2 Then
                            Select Case Value.ToString
                                Case "False to True"
                                    DB.EventDrivenDigitalLogType = EventDrivenDigitalLogTypes.FalseToTrue
                                Case "True to False"
                                    DB.EventDrivenDigitalLogType = EventDrivenDigitalLogTypes.TrueToFalse
                                Case "Both"
                                    DB.EventDrivenDigitalLogType = EventDrivenDigitalLogTypes.Both
                            End Select
                        Else
                            Select Case Value.ToString
                                Case "FalseToTrue"
                                    DB.EventDrivenDigitalLogType = EventDrivenDigitalLogTypes.FalseToTrue
                                Case "TrueToFalse"
                                    DB.EventDrivenDigitalLogType = EventDrivenDigitalLogTypes.TrueToFalse
                                Case "Both"
                                    DB.EventDrivenDigitalLogType = EventDrivenDigitalLogTypes.Both
                            End Select
                        End If
                    Case "MongoDBPort"
                        DB.MongoDBPort = CType(Value, Integer)
                    Case "CassandraPort"
                        DB.CassandraPort = CType(Value, Integer)
                    Case "PostgreSQLPort"
                        DB.PostgreSQLPort = CType(Value, Integer)
                    Case "SQLServerPort"
                        DB.SQLServerPort = CType(Value, Integer)
                    Case "OraclePort"
                        DB.OraclePort = CType(Value, Integer)
                    Case "OracleUseTNSNamesFile"
                        DB.OracleUseTNSNamesFile = CType(Value, Boolean)
                    Case "OracleTNSNamesFolder"
                        DB.OracleTNSNamesFolder = CStr(Value)
                    Case "mySQLPort"
                        DB.mySQLPort = CType(Value, Integer)
                    Case "MariaDBPort"
                        DB.MariaDBPort = CType(Value, Integer)
                    Case "InfluxDBPort"
                        DB.InfluxDBPort = CType(Value, Integer)
                    Case "InfluxDBIndexedFields"
                        DB.InfluxDBIndexedFields = CStr(Value)
                    Case "InfluxDBRetentionTime"
                        DB.InfluxDBRetentionTime = CStr(Value)
                    Case "InfluxDBVersion"
                        ' Only "V1" and "V2" are recognised, whatever the Version. Any other text
                        ' leaves InfluxDBVersion unchanged.
                        Select Case Value.ToString
                            Case "V1"
                                DB.InfluxDBVersion = ClassOASProperties.VersionTypes.V1
                            Case "V2"
                                DB.InfluxDBVersion = ClassOASProperties.VersionTypes.V2
                        End Select
                    Case "InfluxDBBucket"
                        DB.InfluxDBBucket = CStr(Value)
                    Case "InfluxDBOrg"
                        DB.InfluxDBOrg = CStr(Value)
                    Case "InfluxDBUrl"
                        DB.InfluxDBUrl = CStr(Value)
                    Case "InfluxDBToken"
                        DB.InfluxDBToken = CStr(Value)
                    Case "Cluster"
                        DB.Cluster = CStr(Value)
                    Case "AccessKey"
                        DB.AccessKey = CStr(Value)
                    Case "SecretKey"
                        DB.SecretKey = CStr(Value)
                    Case "RedshiftPort"
                        DB.RedshiftPort = CInt(Value)
                    Case "AmazonRegion"
                        DB.AmazonRegion = CStr(Value)
                    Case "Url"
                        DB.Url = CStr(Value)
                    Case "MongoDBSrv"
                        DB.MongoDBSrv = CType(Value, Boolean)
                    Case "EnableSSL"
                        DB.EnableSSL = CType(Value, Boolean)
                    Case "SSLCertificate"
                        DB.SSLCertificate = CStr(Value)
                    Case "SSLKey"
                        DB.SSLKey = CStr(Value)
                    ' An unrecognised parameter name leaves the function without logging and
                    ' without touching DB, returning the Boolean default False.
                    Case Else
                        Exit Function
                End Select

            Catch ex As Exception
                ' Logging depends on the shared m_LogErrors switch. When it is off, conversion
                ' failures are silent and the caller sees only the return value.
                If OASLogs.m_LogErrors Then
                    OASLogs.LogError("SetDB_Parameter_Value: ParameterType: " & ParameterType & " Exception: " & ex.Message)
                End If
            End Try
            ' On success this is True only for a changed "Name". After a caught inner exception it
            ' is whatever value the flag held when the exception occurred.
            Return Ouput

        Catch ex As Exception
            ' This outer handler covers exceptions that escape the inner handler. Those can come
            ' only from the inner logging call, and then the result is False.
            If OASLogs.m_LogErrors Then
                OASLogs.LogError("ModuleCommon: SetDB_Parameter_Value: Main Exception: " & ex.Message)
            End If
            Return False
        End Try
    End Function

End Class
