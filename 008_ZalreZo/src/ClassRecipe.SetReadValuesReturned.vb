' Takes the result of a database read delivered by a driver event and turns it into the recipe's
' working field array and its tag-name-to-field-index collection, then asks the client tag layer
' to refresh those tags or writes the values straight back. SetReadValuesReturned unpacks an
' object array: slot 0 holds the rows, slot 1 a success flag, slot 2 the connection open index and
' slot 3 a connection state, with slots 4 to 10 used only by the OEM recipe codes. How rows become
' fields depends on m_RecipeType: parallel arrays for OEM codes, name/value rows for
' multiple-record recipes, or one column per working field, with optional tag-name substitution,
' for all other types. The shared state it touches includes m_WorkingDBFieldsArray, m_colTags,
' m_AllValuesWritten, m_WaitingForValues and the numbered m_SystemErrorNN flags, each of which
' logs an error once and a recovery once.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Text
Imports Newtonsoft.Json

Partial Public Class ClassRecipe
    Implements System.Runtime.Serialization.ISerializable


#Region "RecipeConnect"


    ''' <summary>
    ''' Runs once per delivered read. It returns early when the array is missing or has fewer than
    ''' two slots. Otherwise it records the connection state, rebuilds m_WorkingDBFieldsArray and
    ''' adds entries to m_colTags according to the recipe type. It then hands the tag names to
    ''' OASClientTags.RefreshTagsOnRecipeClientTags and, when m_WriteAlwaysWithNoCheck is set, calls
    ''' WriteValues. This method only adds to m_colTags and never clears it, so entries from earlier
    ''' reads stay in place alongside new ones.
    ''' </summary>
    Private Sub SetReadValuesReturned(ByVal objectArray() As Object)
        'update n narrow table with the values read.  Called from driver events notification

        Dim localRows() As Object 'jagged open dim of all rows and columns
        ' The current row's cells. In the wide-table paths column i lines up with working field i.
        ' In the multiple-record path column 0 is the field name and column 1 the value.
        Dim localCols() As Object
        Dim colCount As Integer
        Dim aDBField As ClassDBField
        ' The typed scratch values below are shared by every branch. Each keeps a converted cell
        ' only until it is either formatted into a tag name or stored as a field's ReadValue, so
        ' no value carries over between fields in a meaningful way.
        Dim doubleValue As Double
        Dim intValue As Integer
        Dim boolValue As Boolean
        Dim singleValue As Single
        Dim longIntValue As Long
        Dim shortIntValue As Short
        Dim sbyteIntValue As SByte
        Dim ulongValue As ULong
        Dim stringValue As String
        Dim dateTimeValue As Date
        Dim aValue As String
        ' Used after the recipe-type step to pull the tag names out of each m_colTags entry before
        ' they are sent for refresh.
        Dim aSimpleTagWithFieldIndex As ClassSimpleTagWithFieldIndex
        Dim tagName As String
        Dim rowIndex As Integer
        ' Snapshot of m_RecipeType taken once per call, so the Select Case works from a single
        ' value for the whole read.
        Dim recipeType As RecipeTypes
        Try
            ' Trace entries go to a custom log named after m_Name only when recipe logging is on.
            ' The same m_LogRecipes check gates every custom log call below, while the numbered
            ' system-error logs are written regardless.
            If m_LogRecipes = True Then
                OASLogs.LogCustom("Recipe-" & m_Name, "SetReadValuesReturned")
            End If

            ' A missing array means nothing was read for this connection. Returning here leaves
            ' the working fields, the tags, the connection state and all flags exactly as the
            ' previous read left them.
            If objectArray Is Nothing = True Then
                'Not reading anything for this DB Connection
                Return
            End If
            'Make sure there is enough array passed in
            If objectArray.GetLength(0) < 2 Then
                'Not reading anything at this UpdateTime for this DB Connection
                If m_LogRecipes = True Then
                    OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: SetReadValuesReturned: objectArray.GetLength(0) < 2")
                End If
                ' Returning here skips all processing, including the connection state update, the
                ' tag refresh and any write-back for this read.
                Return
            End If

            'was dataread successful?
            Dim dataReadSuccessful As Boolean = CType(objectArray(1), Boolean)

            'has the connection changed since this connection was initiated?
            If CStr(m_OpenIndex) = CType(objectArray(2), String) Then
                'connection same as the connection this read data for
                If m_LogRecipes = True Then
                    ' The entries before and after the assignment bracket it, so the log shows
                    ' both the old and the new connection state.
                    OASLogs.LogCustom("Recipe-" & m_Name, "SetReadValuesReturned: RecipeConn_ConnectionState before set: " & RecipeConn_ConnectionState.ToString)
                End If


                ' Only a read tagged with the current m_OpenIndex (compared as text with slot 2)
                ' may change RecipeConn_ConnectionState. A reply that belongs to an earlier
                ' connection leaves the state alone, yet its rows are still processed below. Slot
                ' 3 must hold a value that converts to ConnectionStateTypes; otherwise the cast
                ' throws and the outer handler logs error 13.
                RecipeConn_ConnectionState = CType(objectArray(3), ConnectionStateTypes)


                If m_LogRecipes = True Then
                    OASLogs.LogCustom("Recipe-" & m_Name, "SetReadValuesReturned: RecipeConn_ConnectionState changed to: " & RecipeConn_ConnectionState.ToString)
                End If

            End If


            'are writes started yet?
            If dataReadSuccessful = False Then
                ' A failed read clears m_AllValuesWritten. Within this method the flag is only
                ' ever cleared, never set back to True.
                m_AllValuesWritten = False
            End If

            ' Slot 0 is cast to Object(). If it holds any other type the cast throws, the outer
            ' handler logs error 13, and no tags are refreshed for this read.
            localRows = CType(objectArray(0), Object())
            If localRows Is Nothing = False Then
                'find number of rows returned
                Dim numberOfRows As Integer = localRows.GetLength(0)
                ' With zero rows the working array and the tags stay as they are. The tag refresh
                ' and write-back steps after this block still run, because they sit outside this
                ' check.
                If numberOfRows > 0 Then
                    ' Any failure during row processing that no inner handler catches lands in the
                    ' catch at the end of this block. It is logged as error 12 and raises a system
                    ' alarm, and execution then continues to the tag refresh.
                    Try
                        'calculate the working array from what is read
                        recipeType = m_RecipeType
                        Select Case recipeType
                            ' OEM recipes are filled from the parallel arrays in slots 4 to 9
                            ' rather than from the rows. Only the three OEM codes listed are
                            ' handled; any other code leaves m_WorkingDBFieldsArray and m_colTags
                            ' unchanged for this read.
                            Case RecipeTypes.OEM
                                'OEM - Custom coded
                                If m_OEMCode = "VisionaryMasterControlParameters" Or m_OEMCode = "VisionaryPIDSettings" Or m_OEMCode = "VisionarySchedule" Then
                                    'Read to ADB
                                    'Name is set in the CodeToCallByName; object Array has
                                    '  4 EntireFieldNameArray
                                    '  5 IsString ArrayBooleans
                                    '  6 Values ObjectArray
                                    '  7 RecipeSubsArray ints
                                    '  8 TagNames String Array
                                    '  9 TagNameArrayIndexes Integers
                                    Dim strbuildSetVariables As New System.Text.StringBuilder
                                    ' The log text is started for every OEM read. Field lines are
                                    ' added to it, and it is written out, only when logging is on.
                                    strbuildSetVariables.AppendLine("Recipe: Name: " & m_Name & " ReadValues: " & m_OEMCode)

                                    ' Slots 4 to 7 are indexed by the same field position, and
                                    ' arrayFieldNames sets the count, so the IsString, value and
                                    ' sub arrays need at least as many entries. Slots 8 and 9 are
                                    ' paired only with each other to build the tag entries.
                                    Dim arrayFieldNames() As String = CType(objectArray(4), String())
                                    Dim arrayIsString() As Boolean = CType(objectArray(5), Boolean())
                                    Dim arrayOfValues() As Object = CType(objectArray(6), Object())
                                    Dim arrayOfSubs() As Integer = CType(objectArray(7), Integer())
                                    Dim arrayOfTagNames() As String = CType(objectArray(8), String())
                                    Dim arrayOfIndexes() As Integer = CType(objectArray(9), Integer())

                                    'Visionary special cases
                                    If m_OEMCode = "VisionarySchedule" Then
                                        ' The Visionary data holder is created the first time a
                                        ' schedule read arrives and is kept for later reads, so
                                        ' the execute ID is overwritten on each schedule read.
                                        If m_VisionaryDataArrays Is Nothing Then
                                            m_VisionaryDataArrays = New ClassRecipeVisionary
                                        End If
                                        'this is the index number of schedule that was read
                                        m_VisionaryDataArrays.m_VisionaryScheduleExecuteID = CType(objectArray(10), Integer)
                                    End If

                                    'copy the info in to the m_WorkingDBFieldsArray
                                    ReDim m_WorkingDBFieldsArray(arrayFieldNames.GetLength(0) - 1)
                                    'iterate through the fields
                                    Dim indexIntoTheFields As Integer = 0
                                    ' The working array was just resized to the field count, so
                                    ' each pass fills exactly one slot. Each field gets a
                                    ' one-element tag array holding its own name, so the field
                                    ' name doubles as its tag.
                                    For indexIntoTheFields = 0 To arrayFieldNames.GetLength(0) - 1
                                        Dim aString() As String = New String(0) {}
                                        aString(0) = arrayFieldNames(indexIntoTheFields)
                                        Dim dataType As ClassOASProperties.DataTypeDBTypes
                                        ' Only two data types come out of this path: string when
                                        ' the IsString flag is set, and double otherwise.
                                        If arrayIsString(indexIntoTheFields) = True Then
                                            dataType = ClassOASProperties.DataTypeDBTypes.StringData
                                        Else
                                            dataType = ClassOASProperties.DataTypeDBTypes.DoubleFloatData
                                        End If

                                        ' The field is built with its name as both field name and
                                        ' only tag, the chosen type, and a text length of 255 for
                                        ' either type.
                                        aDBField = New ClassDBField(arrayFieldNames(indexIntoTheFields), aString, dataType, 255, False)
                                        ' The raw object from slot 6 is stored without any type
                                        ' conversion, whatever the chosen data type.
                                        aDBField.ReadValue = arrayOfValues(indexIntoTheFields)

                                        '*************** Fix the values returned not set to quality needed for disable to control work
                                        aDBField.ReadValueQuality = True

                                        'add the index in to the values read to the db field
                                        aDBField.ArrayIndex = arrayOfSubs(indexIntoTheFields)

                                        'add the field
                                        m_WorkingDBFieldsArray(indexIntoTheFields) = aDBField

                                        ' Each field adds a name line and a value line to the log
                                        ' text.
                                        If m_LogRecipes = True Then
                                            strbuildSetVariables.Append(" FieldName: ")
                                            strbuildSetVariables.AppendLine(arrayFieldNames(indexIntoTheFields))
                                            strbuildSetVariables.Append(" DB Value Read: ")
                                            Try
                                                strbuildSetVariables.AppendLine(arrayOfValues(indexIntoTheFields).ToString)
                                            Catch ex As Exception
                                                strbuildSetVariables.AppendLine("Cannot convert to string")
                                            End Try
                                        End If
                                    Next
                                    'create the tag collection
                                    For indexIntoTheFields = 0 To arrayOfTagNames.GetLength(0) - 1
                                        ' Each tag name from slot 8 is paired with the field index
                                        ' at the same position in slot 9. This Add has no local
                                        ' handler, so any exception it raises is caught by the
                                        ' error-12 handler and ends the OEM pass.
                                        m_colTags.Add(arrayOfTagNames(indexIntoTheFields), New ClassSimpleTagWithFieldIndex(arrayOfTagNames(indexIntoTheFields), arrayOfIndexes(indexIntoTheFields)))
                                    Next
                                    'the logging above is here only because if you write null to a database field, the value passed back is nothing and can not convert to a string.
                                    If m_LogRecipes = True Then
                                        ' All field lines collected above are written as a single
                                        ' log entry per read.
                                        OASLogs.LogCustom("Recipe-" & m_Name, strbuildSetVariables.ToString)
                                    End If

                                End If
                            ' Multiple-record recipes read a narrow table in which each row is one
                            ' field, with the field name in column 0 and its value in column 1.
                            ' The working array is rebuilt from scratch, in row order, from the
                            ' rows that pass.
                            Case RecipeTypes.MultipleRecords, RecipeTypes.QueuedMultipleRecord
                                'copy the info in to the m_WorkingDBFieldsArray
                                'iterate though the rows
                                Dim listOfFields As New List(Of Object)
                                ' For rows ("Speed  ", 12.5), (Nothing, 3) and ("Temp", 80), the
                                ' loop builds Speed at index 0 and Temp at index 1. The second row
                                ' clears m_AllValuesWritten without adding a field.
                                For rowIndex = 0 To numberOfRows - 1
                                    localCols = CType(localRows.GetValue(rowIndex), Object())
                                    ' Each row has its own handler, so one bad row is logged,
                                    ' raises an alarm and is skipped while later rows are still
                                    ' read.
                                    Try
                                        ' Or evaluates both sides, so each row needs at least two
                                        ' entries even when column 0 is Nothing.
                                        If localCols(0) Is Nothing Or localCols(1) Is Nothing Then
                                            m_AllValuesWritten = False
                                        Else
                                            'Get the field name
                                            Dim aFieldName As String = CType(localCols(0), String)
                                            ' Only trailing space characters are removed. Leading
                                            ' spaces and other whitespace stay part of the name
                                            ' and therefore of the tag.
                                            aFieldName = aFieldName.TrimEnd(CChar(" "))
                                            'get the value
                                            Dim aValueData As Object = localCols(1)
                                            Dim aTagArray() As String = New String(0) {}
                                            aTagArray(0) = aFieldName
                                            ' Every narrow-table field is typed DoubleFloatData
                                            ' with text length 255, whatever the value's real
                                            ' type. The value object itself is stored unchanged.
                                            aDBField = New ClassDBField(aFieldName, aTagArray, ClassOASProperties.DataTypeDBTypes.DoubleFloatData, 255, False)
                                            aDBField.ReadValue = aValueData
                                            '*************** Fix the values returned not set to quality needed for disable to control work
                                            aDBField.ReadValueQuality = True
                                            ' Adding the field before the tag loop makes
                                            ' listOfFields.Count - 1 the index this field will
                                            ' have in m_WorkingDBFieldsArray after the CopyTo
                                            ' below.
                                            listOfFields.Add(aDBField)

                                            'create the tag collection
                                            SyncLock m_colTags
                                                ' Tag names are taken back from the field's Tags.
                                                ' Empty names are skipped, so they never become
                                                ' keys.
                                                If aDBField.NumberOfTags > 0 Then
                                                    Dim aTagArrayDone() As String = aDBField.Tags
                                                    For Each tagnameDone As String In aTagArrayDone
                                                        aFieldName = tagnameDone
                                                        If aFieldName <> "" Then
                                                            Try
                                                                ' Each entry maps the tag to the field's position in
                                                                ' listOfFields. If Add throws, for example because
                                                                ' the name is already a key from an earlier row or
                                                                ' an earlier read, the exception is ignored and the
                                                                ' row still counts as read.
                                                                m_colTags.Add(aFieldName, New ClassSimpleTagWithFieldIndex(aFieldName, listOfFields.Count - 1))
                                                            Catch ex As Exception

                                                            End Try
                                                        End If
                                                    Next
                                                End If
                                            End SyncLock

                                        End If
                                        ' The numbered m_SystemErrorNN flags latch. An exception
                                        ' sets the flag and logs the error with a stack frame. The
                                        ' next pass that gets through the same step clears the
                                        ' flag and logs one recovery entry with the same number,
                                        ' so repeated successes log nothing.
                                        If m_SystemError04 = True Then
                                            m_SystemError04 = False
                                            OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 4, "ReadValues: Narrow Table OK", False, False, "")
                                        End If

                                    Catch exProcessingRows As Exception
                                        If m_LogRecipes = True Then
                                            ' Failures in a row are logged under error 4. The
                                            ' message text is repeated in the custom log, the
                                            ' system error log and the alarm.
                                            OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Narrow Table Exception: " & exProcessingRows.Message)
                                        End If
                                        m_SystemError04 = True
                                        OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 4, "ReadValues: Narrow Table Exception: " & exProcessingRows.Message, False, False, "", New StackFrame(0, True))
                                        Dim aAlarmRE As ClassAlarmToProcess
                                        ' The alarm time is taken in UTC or local time according
                                        ' to TimeStampIsUTC.
                                        If TimeStampIsUTC = True Then
                                            ' The alarm name combines m_Name with a fixed suffix,
                                            ' so repeated row failures on one recipe produce
                                            ' alarms under the same name.
                                            aAlarmRE = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & exProcessingRows.Message, True, 0, DateTime.UtcNow, 0, False, False)
                                        Else
                                            aAlarmRE = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Exception: " & exProcessingRows.Message, True, 0, DateTime.Now, 0, False, False)
                                        End If
                                        ' The alarm queue is shared, so enqueueing is done under a
                                        ' lock on the queue object itself.
                                        SyncLock OASAlarms.AlarmsToProcessQueue
                                            OASAlarms.AlarmsToProcessQueue.Enqueue(aAlarmRE)
                                        End SyncLock
                                        ' A row that throws also counts as a value not written.
                                        m_AllValuesWritten = False
                                    End Try
                                Next
                                'set to the working array 
                                ReDim m_WorkingDBFieldsArray(listOfFields.Count - 1)
                                ' ReDim to Count - 1 gives an empty array when no row produced a
                                ' field, and CopyTo then copies nothing. A read made up only of
                                ' bad rows therefore leaves m_WorkingDBFieldsArray empty.
                                listOfFields.CopyTo(m_WorkingDBFieldsArray)

                            ' Every other recipe type reads a wide table: each row's columns line
                            ' up, position for position, with the fields already in
                            ' m_WorkingDBFieldsArray, so that array must be set up before the
                            ' first read. When the recipe has substitution or row fields, each row
                            ' yields its own copy of every listed field with rewritten tag names,
                            ' laid out flat as row * numberOfCols + field.
                            Case Else 'RecipeTypes.WithSubstitution or Single Row
                                'copy the info in to the m_WorkingDBFieldsArrayWorkingArray 
                                Dim arrayWorkingDBSubFields(numberOfRows * (m_WorkingDBFieldsArray.GetLength(0)) - 1) As ClassDBField

                                'check if this tagname is in the table
                                If m_DBFieldsForTagNames.GetLength(0) < 1 And m_DBRowsForTagNames.GetLength(0) < 1 Then
                                    'no substitution in the recipe
                                    numberOfRows = 1
                                End If

                                'iterate though the rows 
                                '     row 1 parameter 1
                                '     row 2 parameter 1
                                '     row 3 parameter 1
                                '     row 1 parameter 2
                                '     row 2 parameter 2
                                '     row 3 parameter 2
                                Dim numberOfCols As Integer = m_WorkingDBFieldsArray.GetLength(0)
                                'iterate through the rows
                                For rowIndex = 0 To numberOfRows - 1
                                    ' Both substitution passes write to index rowIndex *
                                    ' numberOfCols + field. With 3 rows and 4 working fields,
                                    ' field 1 of row 2 lands in slot 2 * 4 + 1 = 9 of the 12-slot
                                    ' arrayWorkingDBSubFields. When neither substitution array has
                                    ' entries, numberOfRows was forced to 1 above, so only the
                                    ' first row is used.
                                    localCols = CType(localRows.GetValue(rowIndex), Object())
                                    'iterate through the specific sub fields
                                    For indexToSubField As Integer = 0 To m_DBFieldsForTagNames.GetLength(0) - 1
                                        ' m_DBFieldsForTagNames lists fields whose read value is
                                        ' written into tag names.
                                        ' RecipeWorkingFieldsIndexForTagNames points to the
                                        ' working field whose tag template is rewritten, and
                                        ' ReadIndex is the column that holds the value.
                                        Dim subField As ClassDBField = m_DBFieldsForTagNames(indexToSubField)
                                        If subField Is Nothing = False Then
                                            'get the field we will set values into
                                            Dim adbFieldArray As ClassDBField = m_WorkingDBFieldsArray(subField.RecipeWorkingFieldsIndexForTagNames)
                                            ' An error for one substitution field in one row is
                                            ' logged as error 6 and the loop carries on. That slot
                                            ' stays Nothing unless the row pass below fills it.
                                            Try
                                                'are we reading with add record or just update record
                                                'if localCols(subField.DataBaseIndex) is  null then not writing to the db.  Get the last value written by some one else and write it back
                                                If localCols(subField.ReadIndex) Is Nothing Then
                                                    ' A null cell is tolerated when m_SkipNullDBValues
                                                    ' is set. Otherwise it clears m_AllValuesWritten and
                                                    ' logs error 5. In both cases no field is built for
                                                    ' this slot in this pass.
                                                    If m_SkipNullDBValues = False Then
                                                        'not ok if you get here
                                                        m_AllValuesWritten = False
                                                        If m_LogRecipes = True Then
                                                            OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Value read is null")
                                                        End If
                                                        m_SystemError05 = True
                                                        OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 5, "ReadValues: Value read is null", False, False, "", New StackFrame(0, True))
                                                    End If
                                                Else
                                                    ' A non-null value clears a latched error 5 and logs
                                                    ' one recovery entry.
                                                    If m_SystemError05 = True Then
                                                        m_SystemError05 = False
                                                        OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 5, "ReadValues: Value read", False, False, "")
                                                    End If

                                                    'substitute the tag number from the db in to the tagname to start with
                                                    'set key name and if tagname to write is the same as the value read, do not write it
                                                    Dim aValueTag As String = adbFieldArray.Tags(0)

                                                    ' The template is the working field's first tag.
                                                    ' Every occurrence of RecipeDBValueString in it is
                                                    ' replaced by the cell converted to the sub field's
                                                    ' type. For example, the template "Line#.Speed" with
                                                    ' "#" as the value string, format "00" and an
                                                    ' integer cell of 7 gives "Line07.Speed". A data
                                                    ' type with no case leaves the template unchanged.
                                                    Select Case subField.DataType
                                                        Case ClassOASProperties.DataTypeDBTypes.BooleanData 'Boolean
                                                            'replace the value in the field
                                                            Try
                                                                ' A real Boolean is taken as it is; anything else
                                                                ' goes through the conversion described below.
                                                                If localCols(subField.ReadIndex).GetType Is GetType(Boolean) Then
                                                                    boolValue = CType(localCols(subField.ReadIndex), Boolean)
                                                                Else
                                                                    ' Any non-Boolean value is converted by Visual Basic
                                                                    ' Boolean rules, so any nonzero number gives True.
                                                                    ' If the conversion throws, the exception is
                                                                    ' passed on to the handler below and no
                                                                    ' field is made for this row.
                                                                    ulongValue = If(CType(localCols(subField.ReadIndex), Boolean), 1UL, 0UL)
                                                                    ' ULong.Parse("1") yields 1, so this compares
                                                                    ' against the 1 or 0 chosen on the line above.
                                                                    If ulongValue.Equals(ULong.Parse("1")) Then
                                                                        boolValue = True
                                                                    Else
                                                                        boolValue = False
                                                                    End If

                                                                End If
                                                            Catch ex As Exception

                                                                ' Rethrowing sends a failed conversion to the
                                                                ' error-6 handler, so no field is made for this
                                                                ' slot.
                                                                Throw
                                                            End Try
                                                            ' Boolean text is "True" or "False"; no format
                                                            ' string is applied for this type.
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, boolValue.ToString)

                                                        Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData 'Double
                                                            'replace the value in the field
                                                            doubleValue = CType(localCols(subField.ReadIndex), Double)
                                                            ' CType on the boxed cell converts it using Visual
                                                            ' Basic rules, so a cell of another numeric type, or
                                                            ' numeric text, is accepted. Anything that cannot
                                                            ' convert throws into the error-6 handler.
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, doubleValue.ToString(subField.RecipeDBValueFormat))

                                                        Case ClassOASProperties.DataTypeDBTypes.IntegerData 'Integer
                                                            'replace the value in the field
                                                            intValue = CType(localCols(subField.ReadIndex), Integer)
                                                            ' Integer values go through RecipeDBValueFormat, so
                                                            ' the format controls padding, as in the "00"
                                                            ' example above.
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, intValue.ToString(subField.RecipeDBValueFormat))

                                                        Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                            'replace the value in the field
                                                            stringValue = CType(localCols(subField.ReadIndex), String)
                                                            ' String values are inserted exactly as read, with
                                                            ' no format applied.
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, stringValue)

                                                        Case ClassOASProperties.DataTypeDBTypes.DateTimeData 'Date
                                                            'replace the value in the field
                                                            dateTimeValue = CType(localCols(subField.ReadIndex), Date)
                                                            ' Dates are formatted with RecipeDBValueFormat, so
                                                            ' that format decides how the date and time appear
                                                            ' inside the tag name.
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, dateTimeValue.ToString(subField.RecipeDBValueFormat))

                                                        Case ClassOASProperties.DataTypeDBTypes.SingleFloatData 'Single()
                                                            'replace the value in the field
                                                            singleValue = CType(localCols(subField.ReadIndex), Single)
                                                            ' Single, Long, Short and SByte follow the same
                                                            ' pattern: convert the cell, then format it into the
                                                            ' template.
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, singleValue.ToString(subField.RecipeDBValueFormat))

                                                        Case ClassOASProperties.DataTypeDBTypes.LongInteger 'Long()
                                                            'replace the value in the field
                                                            longIntValue = CType(localCols(subField.ReadIndex), Long)
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, longIntValue.ToString(subField.RecipeDBValueFormat))

                                                        Case ClassOASProperties.DataTypeDBTypes.ShortInteger 'Short
                                                            'replace the value in the field
                                                            shortIntValue = CType(localCols(subField.ReadIndex), Short)
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, shortIntValue.ToString(subField.RecipeDBValueFormat))

                                                        Case ClassOASProperties.DataTypeDBTypes.SByteInteger 'Sbyte()
                                                            'replace the value in the field
                                                            sbyteIntValue = CType(localCols(subField.ReadIndex), SByte)
                                                            aValueTag = aValueTag.Replace(subField.RecipeDBValueString, sbyteIntValue.ToString(subField.RecipeDBValueFormat))

                                                    End Select
                                                    'if value too long, the datalength will take care of checking it and give an error
                                                    Dim aTagArray() As String = New String(0) {}
                                                    aTagArray(0) = aValueTag
                                                    ' The new field keeps the working field's type and
                                                    ' text length but takes the substituted name as both
                                                    ' its name and only tag. The data-length check
                                                    ' applies to that name, as the comment above notes.
                                                    Dim bDBField As New ClassDBField(aValueTag, aTagArray, adbFieldArray.DataType, adbFieldArray.TextLength, False)
                                                    ' The field starts with no value and bad quality;
                                                    ' the value pass further down fills both.
                                                    bDBField.ReadValue = Nothing
                                                    bDBField.ReadValueQuality = False
                                                    ' ReadIndex records which working field this copy
                                                    ' came from.
                                                    bDBField.ReadIndex = subField.RecipeWorkingFieldsIndexForTagNames
                                                    ' The field goes into the slot for this row and
                                                    ' working field. The row pass below may then find it
                                                    ' and rewrite its tag again.
                                                    arrayWorkingDBSubFields(rowIndex * numberOfCols + subField.RecipeWorkingFieldsIndexForTagNames) = bDBField
                                                End If
                                                ' Error 6 is cleared once a substitution field gets
                                                ' through for any row.
                                                If m_SystemError06 = True Then
                                                    m_SystemError06 = False
                                                    OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 6, "ReadValues: Sub OK", False, False, "")
                                                End If
                                            Catch exBySub As Exception
                                                If m_LogRecipes = True Then
                                                    OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Sub Exception: " & exBySub.Message)
                                                End If
                                                m_SystemError06 = True
                                                OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 6, "ReadValues: Sub Exception: " & exBySub.Message, False, False, "", New StackFrame(0, True))
                                            End Try
                                        End If
                                    Next
                                    'iterate through the NON substitution standard fields
                                    For indexToSubField As Integer = 0 To m_DBRowsForTagNames.GetLength(0) - 1
                                        ' m_DBRowsForTagNames lists fields whose tag template
                                        ' receives the row number, so each row produces distinct
                                        ' tag names.
                                        Dim subField As ClassDBField = m_DBRowsForTagNames(indexToSubField)
                                        'is the read sub field there?
                                        If subField Is Nothing = False Then
                                            ' If the value pass above built no field for this
                                            ' slot, a new field is made from the working field's
                                            ' template. If it did, the already value-substituted
                                            ' tag gets the row number substituted in place. Either
                                            ' way the row number is formatted with
                                            ' RecipeDBValueFormat and starts at 0, so row index 2
                                            ' with format "00" gives "02".
                                            Try
                                                'do we need to add a row in the DB table if we are just interested in reading values? 
                                                If arrayWorkingDBSubFields(rowIndex * numberOfCols + subField.RecipeWorkingFieldsIndexForTagNames) Is Nothing Then
                                                    'The value wasn't previously read because it didn't exist.  Get a record to see go through the values and create a new record and values
                                                    Dim afiel As ClassDBField = m_WorkingDBFieldsArray(subField.RecipeWorkingFieldsIndexForTagNames)
                                                    'set a key name that will not orverwritten for the read
                                                    Dim aValTagName As String = afiel.Tags(0)
                                                    'substitute the tag number from the db in to the tagname to start with
                                                    aValTagName = aValTagName.Replace(subField.RecipeDBValueString, rowIndex.ToString(subField.RecipeDBValueFormat))
                                                    'Put it in to the array
                                                    Dim aTagArrayx() As String = New String(0) {}
                                                    aTagArrayx(0) = aValTagName
                                                    ' Like the fields from the value pass, the new field
                                                    ' has no value and bad quality until the read pass
                                                    ' below fills it.
                                                    Dim bDBFieldx As New ClassDBField(aValTagName, aTagArrayx, afiel.DataType, afiel.TextLength, False)
                                                    bDBFieldx.ReadValue = Nothing
                                                    bDBFieldx.ReadValueQuality = False
                                                    bDBFieldx.ReadIndex = subField.RecipeWorkingFieldsIndexForTagNames
                                                    arrayWorkingDBSubFields(rowIndex * numberOfCols + subField.RecipeWorkingFieldsIndexForTagNames) = bDBFieldx
                                                Else
                                                    'the item was read but now has to get a new tag name substituted
                                                    'get the dbfield 
                                                    Dim afiel As ClassDBField = arrayWorkingDBSubFields(rowIndex * numberOfCols + subField.RecipeWorkingFieldsIndexForTagNames)
                                                    'get the tag name 
                                                    Dim aValTagname As String = afiel.Tags(0)
                                                    'substitute the tag number from the db in to the tagname to start with
                                                    aValTagname = aValTagname.Replace(subField.RecipeDBValueString, rowIndex.ToString(subField.RecipeDBValueFormat))
                                                    'Put it in to the array
                                                    Dim aTagArray() As String = New String(0) {}
                                                    aTagArray(0) = aValTagname
                                                    'set the tag replacement string
                                                    afiel.Tags = aTagArray
                                                End If
                                                ' Error 7 covers the row-number pass and clears the
                                                ' same way as the others.
                                                If m_SystemError07 = True Then
                                                    m_SystemError07 = False
                                                    OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 7, "ReadValues: Sub OK", False, False, "")
                                                End If
                                            Catch ExBySub2 As Exception
                                                If m_LogRecipes = True Then
                                                    OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Sub Exception: " & ExBySub2.Message)
                                                End If
                                                m_SystemError07 = True
                                                OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 7, "ReadValues: Sub Exception: " & ExBySub2.Message, False, False, "", New StackFrame(0, True))
                                            End Try
                                        End If
                                    Next
                                Next
                                ' Length > 0 here is the opposite of the earlier < 1 test. This
                                ' branch therefore runs exactly when the rows were expanded, and
                                ' the Else branch runs only with numberOfRows forced to 1.
                                If m_DBFieldsForTagNames.Length > 0 Or m_DBRowsForTagNames.Length > 0 Then
                                    'need to convert to a single dimension, decompress and set the newworkingArray
                                    ReDim m_WorkingDBFieldsArray(arrayWorkingDBSubFields.GetLength(0) - 1)
                                    ' CopyTo copies references, so setting ReadValue on fields in
                                    ' arrayWorkingDBSubFields below also updates
                                    ' m_WorkingDBFieldsArray. Slots for working fields in neither
                                    ' substitution list were never filled, so they stay Nothing in
                                    ' the new working array.
                                    arrayWorkingDBSubFields.CopyTo(m_WorkingDBFieldsArray, 0)
                                    'now iterate to extract the value and fill in the array
                                    'iterate though the rows 
                                    '     row 1 parameter 1
                                    '     row 1 parameter 2
                                    '     row 2 parameter 1
                                    '     row 2 parameter 2

                                    'iterate through the rows
                                    For rowIndex = 0 To numberOfRows - 1
                                        ' In this pass, column indexToSubField of the row is the
                                        ' value for working field indexToSubField. Each row
                                        ' therefore needs a column for every working field that
                                        ' has a field in that row.
                                        localCols = CType(localRows.GetValue(rowIndex), Object())
                                        'iterate through the specific sub fields
                                        For indexToSubField As Integer = 0 To numberOfCols - 1
                                            ' Nothing slots are skipped, so working fields outside
                                            ' both substitution lists are neither read nor tagged.
                                            Dim subField As ClassDBField = arrayWorkingDBSubFields(rowIndex * numberOfCols + indexToSubField)
                                            'is the read sub field there?
                                            If subField Is Nothing = False Then
                                                Try
                                                    'are we reading with add record or just update record
                                                    'if localCols(subField.DataBaseIndex) is  null then not writing to the db.  Get the last value written by some one else and write it back
                                                    If localCols(indexToSubField) Is Nothing Then
                                                        ' A null value is an error only when
                                                        ' m_SkipNullDBValues is False. In that case it
                                                        ' clears m_AllValuesWritten only if the field has at
                                                        ' least one non-empty tag, so a field with no usable
                                                        ' tag does not affect the write state.
                                                        If m_SkipNullDBValues = False Then

                                                            'mark that not all values writtem
                                                            If subField.NumberOfTags > 0 Then
                                                                For Each aTagname As String In subField.Tags
                                                                    If aTagname <> "" Then
                                                                        m_AllValuesWritten = False
                                                                    End If
                                                                Next
                                                            End If


                                                            If m_LogRecipes = True Then
                                                                OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Value read is null")
                                                            End If
                                                            m_SystemError08 = True
                                                            ' Null values in the expanded path are logged under
                                                            ' error 8, and the next non-null value clears it.
                                                            OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 8, "Value read is null", False, False, "", New StackFrame(0, True))
                                                        End If
                                                    Else
                                                        If m_SystemError08 = True Then
                                                            m_SystemError08 = False
                                                            OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 8, "Value read", False, False, "")
                                                        End If

                                                        ' Each case converts the cell to the field's
                                                        ' declared type, stores it as ReadValue and marks
                                                        ' quality good. A type with no case leaves the value
                                                        ' untouched but still registers its tags.
                                                        Select Case subField.DataType
                                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData 'Boolean
                                                                'replace the value in the field
                                                                Try
                                                                    If localCols(indexToSubField).GetType Is GetType(Boolean) Then
                                                                        boolValue = CType(localCols(indexToSubField), Boolean)
                                                                    Else
                                                                        ' The same Visual Basic Boolean conversion as in the
                                                                        ' substitution pass, so any nonzero number gives
                                                                        ' True.
                                                                        ulongValue = If(CType(localCols(indexToSubField), Boolean), 1UL, 0UL)
                                                                        If ulongValue.Equals(ULong.Parse("1")) Then
                                                                            boolValue = True
                                                                        Else
                                                                            boolValue = False
                                                                        End If

                                                                    End If
                                                                Catch ex As Exception
                                                                    Throw

                                                                End Try
                                                                subField.ReadValue = boolValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData 'Double
                                                                'replace the value in the field
                                                                doubleValue = CType(localCols(indexToSubField), Double)
                                                                subField.ReadValue = doubleValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData 'Integer
                                                                'replace the value in the field
                                                                intValue = CType(localCols(indexToSubField), Integer)
                                                                subField.ReadValue = intValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                                'replace the value in the field
                                                                stringValue = CType(localCols(indexToSubField), String)
                                                                subField.ReadValue = stringValue
                                                                ' Converting True to the string "True" and back
                                                                ' gives True, the same quality as the other cases.
                                                                subField.ReadValueQuality = CType(CType(True, String), Boolean)

                                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData 'Date
                                                                'replace the value in the field
                                                                dateTimeValue = CType(localCols(indexToSubField), Date)
                                                                subField.ReadValue = dateTimeValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData 'Single()
                                                                'replace the value in the field
                                                                singleValue = CType(localCols(indexToSubField), Single)
                                                                subField.ReadValue = singleValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger 'Long()
                                                                'replace the value in the field
                                                                longIntValue = CType(localCols(indexToSubField), Long)
                                                                subField.ReadValue = longIntValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger 'Short
                                                                'replace the value in the field
                                                                shortIntValue = CType(localCols(indexToSubField), Short)
                                                                subField.ReadValue = shortIntValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger 'Sbyte()
                                                                'replace the value in the field
                                                                sbyteIntValue = CType(localCols(indexToSubField), SByte)
                                                                subField.ReadValue = sbyteIntValue
                                                                subField.ReadValueQuality = True

                                                        End Select
                                                        'create the tag collection
                                                        SyncLock m_colTags
                                                            ' The tag index is the field's flat position, row *
                                                            ' numberOfCols + column, which is where the field
                                                            ' sits in m_WorkingDBFieldsArray after the CopyTo.
                                                            ' With 4 columns, column 3 of row 1 registers index
                                                            ' 7.
                                                            If subField.NumberOfTags > 0 Then
                                                                For Each aTagname As String In subField.Tags
                                                                    If aTagname <> "" Then
                                                                        Try
                                                                            ' If Add throws, for example because the tag is
                                                                            ' already a key, the exception is ignored and the
                                                                            ' earlier index stays in use.
                                                                            m_colTags.Add(aTagname, New ClassSimpleTagWithFieldIndex(aTagname, rowIndex * numberOfCols + indexToSubField))
                                                                        Catch ex As Exception
                                                                        End Try
                                                                    End If
                                                                Next
                                                            End If
                                                        End SyncLock

                                                    End If
                                                    If m_SystemError09 = True Then
                                                        m_SystemError09 = False
                                                        OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 9, "ReadValues: Sub OK", False, False, "")
                                                    End If
                                                Catch ex As Exception
                                                    If m_LogRecipes = True Then
                                                        OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Sub Exception: " & ex.Message)
                                                    End If
                                                    m_SystemError09 = True
                                                    OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 9, "ReadValues: Sub Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                    ' A field whose value could not be converted is kept
                                                    ' but marked bad quality. It gets no new tag entry
                                                    ' from this read, although one added by an earlier
                                                    ' read remains.
                                                    subField.ReadValueQuality = False
                                                End Try
                                            End If
                                        Next
                                    Next
                                Else
                                    'the table is not nessescarily lined up with the data connection
                                    'iterate through the rows
                                    For rowIndex = 0 To numberOfRows - 1
                                        ' Without substitution the working fields are used in
                                        ' place: column i of the row goes into field i. Because
                                        ' numberOfRows is 1 here, only the first row is read.
                                        localCols = CType(localRows.GetValue(rowIndex), Object())
                                        'iterate through the specific sub fields
                                        For indexToNoRowSubField As Integer = 0 To m_WorkingDBFieldsArray.GetLength(0) - 1
                                            Dim subField As ClassDBField = m_WorkingDBFieldsArray(indexToNoRowSubField)
                                            'is the read sub field there?
                                            If subField Is Nothing = False Then
                                                Try
                                                    'are we reading with add record or just update record
                                                    'if localCols(subField.DataBaseIndex) is  null then not writing to the db.  Get the last value written by some one else and write it back
                                                    If localCols(indexToNoRowSubField) Is Nothing Then
                                                        ' The same null rule as the expanded path applies,
                                                        ' logged under error 10.
                                                        If m_SkipNullDBValues = False Then
                                                            If subField.NumberOfTags > 0 Then
                                                                For Each aTagname As String In subField.Tags
                                                                    If aTagname <> "" Then
                                                                        m_AllValuesWritten = False
                                                                    End If
                                                                Next
                                                            End If

                                                            If m_LogRecipes = True Then
                                                                OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: Recipe: Name: " & m_Name & " ReadValues: Value read is null")
                                                            End If
                                                            m_SystemError10 = True
                                                            OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 10, "ReadValues: Value read is null", False, False, "", New StackFrame(0, True))
                                                        End If
                                                    Else

                                                        If m_SystemError10 = True Then
                                                            m_SystemError10 = False
                                                            OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 10, "ReadValues: Value read", False, False, "")
                                                        End If

                                                        ' Each type's value is stored as ReadValue with good
                                                        ' quality; string types keep the value exactly as
                                                        ' read.
                                                        Select Case subField.DataType
                                                            Case ClassOASProperties.DataTypeDBTypes.BooleanData 'Boolean
                                                                'replace the value in the field
                                                                Try
                                                                    If localCols(indexToNoRowSubField).GetType Is GetType(Boolean) Then
                                                                        boolValue = CType(localCols(indexToNoRowSubField), Boolean)
                                                                    Else
                                                                        ulongValue = If(CType(localCols(indexToNoRowSubField), Boolean), 1UL, 0UL)
                                                                        If ulongValue.Equals(ULong.Parse("1")) Then
                                                                            boolValue = True
                                                                        Else
                                                                            boolValue = False
                                                                        End If

                                                                    End If
                                                                Catch ex As Exception
                                                                    Throw

                                                                End Try
                                                                subField.ReadValue = boolValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.DoubleFloatData 'Double
                                                                'replace the value in the field
                                                                doubleValue = CType(localCols(indexToNoRowSubField), Double)
                                                                subField.ReadValue = doubleValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.IntegerData 'Integer
                                                                'replace the value in the field
                                                                intValue = CType(localCols(indexToNoRowSubField), Integer)
                                                                subField.ReadValue = intValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.StringData, ClassOASProperties.DataTypeDBTypes.NChar, ClassOASProperties.DataTypeDBTypes.Varchar, ClassOASProperties.DataTypeDBTypes.NVarchar
                                                                'replace the value in the field
                                                                stringValue = CType(localCols(indexToNoRowSubField), String)
                                                                subField.ReadValue = stringValue
                                                                subField.ReadValueQuality = CType(CType(True, String), Boolean)

                                                            Case ClassOASProperties.DataTypeDBTypes.DateTimeData 'Date
                                                                'replace the value in the field
                                                                dateTimeValue = CType(localCols(indexToNoRowSubField), Date)
                                                                subField.ReadValue = dateTimeValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.SingleFloatData 'Single()
                                                                'replace the value in the field
                                                                singleValue = CType(localCols(indexToNoRowSubField), Single)
                                                                subField.ReadValue = singleValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.LongInteger 'Long()
                                                                'replace the value in the field
                                                                longIntValue = CType(localCols(indexToNoRowSubField), Long)
                                                                subField.ReadValue = longIntValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.ShortInteger 'Short
                                                                'replace the value in the field
                                                                shortIntValue = CType(localCols(indexToNoRowSubField), Short)
                                                                subField.ReadValue = shortIntValue
                                                                subField.ReadValueQuality = True

                                                            Case ClassOASProperties.DataTypeDBTypes.SByteInteger 'Sbyte()
                                                                'replace the value in the field
                                                                sbyteIntValue = CType(localCols(indexToNoRowSubField), SByte)
                                                                subField.ReadValue = sbyteIntValue
                                                                subField.ReadValueQuality = True

                                                        End Select
                                                        'create the tag collection
                                                        SyncLock m_colTags
                                                            If subField.NumberOfTags > 0 Then
                                                                For Each aTagname As String In subField.Tags
                                                                    If aTagname <> "" Then
                                                                        Try
                                                                            ' The tag index is the column position, which here
                                                                            ' equals the field's position in
                                                                            ' m_WorkingDBFieldsArray.
                                                                            m_colTags.Add(aTagname, New ClassSimpleTagWithFieldIndex(aTagname, indexToNoRowSubField))
                                                                        Catch ex As Exception
                                                                        End Try
                                                                    End If
                                                                Next
                                                            End If
                                                        End SyncLock

                                                    End If
                                                    If m_SystemError11 = True Then
                                                        m_SystemError11 = False
                                                        OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 11, "ReadValues: Sub OK", False, False, "")
                                                    End If
                                                Catch ex As Exception
                                                    If m_LogRecipes = True Then
                                                        OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Sub Exception: " & ex.Message)
                                                    End If
                                                    m_SystemError11 = True
                                                    OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 11, "ReadValues: Sub Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                                                    ' As in the expanded path, a failed conversion keeps
                                                    ' the field but marks it bad quality, and the
                                                    ' failure is logged as error 11.
                                                    subField.ReadValueQuality = False
                                                End Try
                                            End If
                                        Next
                                    Next
                                End If
                        End Select
                        ' Error 12 covers the whole recipe-type step. It clears on the first read
                        ' that finishes that step without an unhandled exception.
                        If m_SystemError12 = True Then
                            m_SystemError12 = False
                            OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 12, "ReadValues: OK", False, False, "")
                        End If
                    Catch ex As Exception
                        If m_LogRecipes = True Then
                            OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: ReadValues: Exception: " & ex.Message)
                        End If
                        m_SystemError12 = True
                        OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 12, "ReadValues: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
                        ' The alarm is built like the per-row alarm but with a different name
                        ' suffix, so the two kinds of failure are told apart.
                        Dim aAlarmRE As ClassAlarmToProcess
                        If TimeStampIsUTC = True Then
                            aAlarmRE = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: Exception: " & ex.Message, True, 0, DateTime.UtcNow, 0, False, False)
                        Else
                            aAlarmRE = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: Exception: " & ex.Message, True, 0, DateTime.Now, 0, False, False)
                        End If
                        SyncLock OASAlarms.AlarmsToProcessQueue
                            OASAlarms.AlarmsToProcessQueue.Enqueue(aAlarmRE)
                        End SyncLock
                    End Try
                End If

                ' In write-always mode the tag list is sent to the client tag layer only while
                ' m_NeedsContinuousTagsSet is True. That flag is cleared afterwards, so later
                ' reads skip the refresh and go straight to WriteValues.
                If m_WriteAlwaysWithNoCheck = True Then
                    If m_NeedsContinuousTagsSet = True Then
                        SyncLock m_colTags
                            ' Names are collected while holding the m_colTags lock, the same lock
                            ' used when entries are added in the narrow and wide paths.
                            Dim atagListOfNames As New List(Of String)
                            If m_colTags.Count > 0 Then
                                For Each kvp As KeyValuePair(Of String, Object) In m_colTags
                                    aSimpleTagWithFieldIndex = CType(kvp.Value, ClassSimpleTagWithFieldIndex)
                                    ' Entries with no tag object are skipped, so the list holds
                                    ' only real tag names.
                                    If Not aSimpleTagWithFieldIndex Is Nothing Then
                                        atagListOfNames.Add(aSimpleTagWithFieldIndex.TagName)
                                    End If
                                Next
                                If atagListOfNames.Count > 0 Then
                                    'set to write
                                    If m_WriteAlwaysWithNoCheck = True Then
                                        m_WaitingForValues = False
                                    Else
                                        m_WaitingForValues = True 'This is an old value so make sure to write when it is refreshed later
                                    End If
                                    'set update
                                    OASClientTags.RefreshTagsOnRecipeClientTags(atagListOfNames.ToArray, RecipeConnInstanceGUID)
                                End If
                            End If
                        End SyncLock
                        ' The flag is cleared whether or not any names were sent.
                        m_NeedsContinuousTagsSet = False
                    End If
                Else

                    'if m_WriteAlwaysWithNoCheck is false, we will need to do the readtags from the connection not the recipe
                    Dim noDBTagCollection As New List(Of String)
                    'everything std gets the value from the client tags  and notifies ok after reading
                    'copy the tag names in to the array ready to request tags.
                    'DO NOT CLEAR THE TAGLIST AFTER.  used for writes
                    SyncLock m_colTags
                        ' Without write-always, every read in this mode sends all current tag
                        ' names for a refresh, identified by RecipeConnInstanceGUID. That includes
                        ' names kept from earlier reads.
                        If m_colTags.Count > 0 Then
                            For Each kvp As KeyValuePair(Of String, Object) In m_colTags
                                aSimpleTagWithFieldIndex = CType(kvp.Value, ClassSimpleTagWithFieldIndex)
                                If Not aSimpleTagWithFieldIndex Is Nothing Then
                                    noDBTagCollection.Add(aSimpleTagWithFieldIndex.TagName)
                                End If
                            Next
                            If noDBTagCollection.Count > 0 Then
                                'set to write
                                If m_WriteAlwaysWithNoCheck = True Then
                                    m_WaitingForValues = False
                                Else
                                    m_WaitingForValues = True 'This is an old value so make sure to write when it is refreshed later
                                End If
                                'set update
                                OASClientTags.RefreshTagsOnRecipeClientTags(noDBTagCollection.ToArray, RecipeConnInstanceGUID)
                            End If
                        End If

                    End SyncLock
                End If

                ' Write-always recipes write back after every read that reaches this point,
                ' including one with zero rows or one whose row processing failed.
                ' m_WaitingForValues is cleared first.
                If m_WriteAlwaysWithNoCheck = True Then
                    m_WaitingForValues = False
                    'Write the values back
                    WriteValues()
                End If
            Else
                ' Reached when slot 0 is Nothing. No tags are refreshed and no write happens for
                ' this read.
                If m_LogRecipes = True Then
                    OASLogs.LogCustom("Recipe-" & m_Name, "****  Error: SetReadValuesReturned: localRowsArray Is Nothing")
                End If
            End If

            ' Error 13 is the outermost latch. It clears on any call that gets past the early
            ' returns without an unhandled exception.
            If m_SystemError13 = True Then
                m_SystemError13 = False
                OASLogs.LogSystemError(0, False, "Recipe", m_Name, "Values", 13, "ReadValues: OK", False, False, "")
            End If

        Catch ex As Exception
            ' Anything the inner handlers do not catch, such as a slot that does not cast to the
            ' expected type, is logged here as error 13 with no alarm and is not rethrown.
            m_SystemError13 = True
            OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Values", 13, "ReadValues: Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub


#End Region

End Class
