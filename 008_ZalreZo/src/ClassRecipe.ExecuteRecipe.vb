' Starts one recipe run and prepares its working field definitions before a database connection is
' opened. StartExecute resets the run flags and the confirmation and error tags. It then either
' calls ExecuteRecipe at once or, for an active single-record stored-procedure recipe that has
' input tags, requests a refresh of those tags and returns with m_WaitingForSPValues set.
' ExecuteRecipe checks licensing and builds m_WorkingDBFieldsArray by recipe type, expanding the
' #TAG-VALUE:, #DB-FIELD#, #DB-VALUE: and #DB-ROW markers found in each field's first tag. It then
' starts or reuses the connection, or queues a close request when the recipe or runtime is
' inactive.
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Reflection.Emit
Imports System.Threading.Thread
Imports System.Timers
Imports System.Environment

Partial Public Class ClassRecipe
    Implements System.Runtime.Serialization.ISerializable

#Region "Classes and subs for recipes"

    ''' <summary>
    ''' Entry point for one run. Nothing is changed when m_QueryStringReady is False, so flags left
    ''' by a previous run survive an early exit. The order is fixed: flags and feedback tags are
    ''' reset first, then stored procedure inputs are gathered, and only then is ExecuteRecipe
    ''' called, either directly or, on the refresh path, not from this method at all.
    ''' </summary>
    Private Sub StartExecute()


        Try


            If m_QueryStringReady = False Then

                Exit Sub
            End If

            ' The first execute time is stamped in UTC whatever TimeStampIsUTC says; that setting
            ' only changes the alarm timestamps in ExecuteRecipe.
            m_FirstExecuteTime = DateTime.UtcNow

            m_WaitingForCompletion = True   'Wait for recipe to complete before logging a new update.

            m_StoppedOnFailure = False  'Reset the failure flag

            ' All value-wait flags start cleared and m_AllValuesWritten starts True, so nothing
            ' from an earlier run counts as pending; only m_WaitingForSPValues can be raised again
            ' further down in this method.
            m_WaitingForValues = False
            m_WaitingForSPValues = False
            m_WaitingForFinalValues = False
            m_CompareFinalValues = False
            m_AllValuesWritten = True

            'reset the confirmation flag if needed
            If m_UseTagValueForConfirmation = True And m_TagForConfirmation <> "" Then

                ' Tag names beginning with "\\" are written through the recipe client as
                ' one-element name and value arrays; any other name is queued through
                ' FENREVELWriteTagValues. The error tag below and the not-licensed path in
                ' ExecuteRecipe use the same split.
                If m_TagForConfirmation.StartsWith("\\") Then 'Write to OPCClient

                    Dim WriteTagNames(0) As String
                    Dim WriteTagValues(0) As Object

                    WriteTagNames(0) = m_TagForConfirmation

                    ' The confirmation tag is set to False at the start of every run, so a True
                    ' left over from the previous run is not carried into this one.
                    WriteTagValues(0) = False

                    FENREVELClientTags.RecipeClientTags.WriteValues(WriteTagNames, WriteTagValues)

                Else

                    FENREVELWriteTagValues.AddWriteValue(m_TagForConfirmation, False)

                End If

            End If

            'Reset the tag for errors
            If m_UseTagValueForErrors = True And m_TagForErrors <> "" Then

                If m_TagForErrors.StartsWith("\\") Then 'Write to OPCClient

                    Dim WriteTagNames(0) As String
                    Dim WriteTagValues(0) As Object

                    WriteTagNames(0) = m_TagForErrors

                    ' Zero is the error tag's reset value; the not-licensed path in ExecuteRecipe
                    ' writes 5 to the same tag.
                    WriteTagValues(0) = 0

                    FENREVELClientTags.RecipeClientTags.WriteValues(WriteTagNames, WriteTagValues)

                Else

                    FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, 0)

                End If

            End If

            'Check to see if we need to get stored procedure data.
            If m_UseStoredProcedure = True And m_RecipeType = RecipeTypes.SingleRecord Then
                ' When the recipe or the runtime is inactive, input gathering is skipped and
                ' ExecuteRecipe takes its inactive branch, which closes any connection that is not
                ' already closed instead of executing.
                If m_RecipeActive = False Or m_OPCSystemsRuntimeActive = False Then
                    ' ReDim with an upper bound of -1 yields a zero-length array, so no parameters
                    ' from an earlier run remain.
                    ReDim m_WorkingSPInputParametersArray(-1)
                    ExecuteRecipe()
                Else
                    'Get the values
                    ReDim m_WorkingSPInputParametersArray(m_SPInputParametersArray.GetLength(0) - 1)

                    ' The working array was sized from the source length above, so a source with
                    ' no parameters gives an empty array and the dictionary stays empty. The
                    ' dictionary is cleared and refilled under a lock on itself, and its keys are
                    ' later copied under the same lock.
                    SyncLock m_SPInputValues

                        'Clear out any value
                        m_SPInputValues.Clear()

                        'Copy the tags into the working array
                        If m_SPInputParametersArray.GetLength(0) > 0 Then

                            m_SPInputParametersArray.CopyTo(m_WorkingSPInputParametersArray, 0)

                            'Populate the InputValues dictionary
                            If m_WorkingSPInputParametersArray.GetLength(0) > 0 Then

                                Dim ATagName As String

                                ' A parameter may list several tags, and a tag shared by several
                                ' parameters is added once with a Nothing value. Example:
                                ' parameters with tags {A, B} and {B, C} give the keys A, B and C.
                                For Each ADBField In m_WorkingSPInputParametersArray

                                    For Each ATagName In ADBField.Tags

                                        If m_SPInputValues.ContainsKey(ATagName) = False Then m_SPInputValues.Add(ATagName, Nothing)

                                    Next

                                Next

                            End If

                        End If

                    End SyncLock

                    ' With at least one tag the run waits: m_WaitingForSPValues is set, the keys
                    ' are snapshotted and a refresh is requested for this recipe's connection
                    ' GUID, and ExecuteRecipe is not called from here. With no tags the parameters
                    ' are emptied and ExecuteRecipe runs at once.
                    If m_SPInputValues.Count > 0 Then
                        m_WaitingForSPValues = True

                        Dim SPInputValuesTagsArray() As String = Array.Empty(Of String)

                        SyncLock m_SPInputValues

                            ' The snapshot array is sized inside the lock, so its length matches
                            ' the key count at the moment of CopyTo; a dictionary changed between
                            ' sizing and copying could make CopyTo throw.
                            ReDim SPInputValuesTagsArray(m_SPInputValues.Count - 1)

                            m_SPInputValues.Keys.CopyTo(SPInputValuesTagsArray, 0)

                        End SyncLock

                        FENREVELClientTags.RefreshTagsOnRecipeClientTags(SPInputValuesTagsArray, RecipeConnInstanceGUID)

                    Else

                        ReDim m_WorkingSPInputParametersArray(-1)

                        ExecuteRecipe()
                    End If

                End If

            Else

                ' Recipes that are not single-record stored-procedure recipes run at once with an
                ' empty parameter array.
                ReDim m_WorkingSPInputParametersArray(-1)

                ExecuteRecipe()

            End If

            ' Error 50 is latched. The catch below sets the flag and logs the exception with a
            ' stack frame, and the next run that gets here without an exception logs "Main OK"
            ' once and clears it. ExecuteRecipe catches all its own exceptions, so error 50 covers
            ' only the steps of this method.
            If m_SystemError50 = True Then
                m_SystemError50 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "StartRecipe", 50, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            m_SystemError50 = True
            Call FENREVELLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "StartRecipe", 50, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub

    ''' <summary>
    ''' Called from StartExecute after m_WorkingSPInputParametersArray has been set for the run. On
    ''' the active, licensed path it builds the working field list and starts or reuses the database
    ''' connection; when inactive it only queues a close.
    ''' </summary>
    Private Sub ExecuteRecipe()
        'this will format the strings for the schedule recipe

        Try

            Dim ADBField As ClassDBField

            ' This method only clears flags 22 through 48, never sets them. Each flag found set is
            ' cleared, and an "Execute Started" entry is logged under its own number, one entry
            ' per flag.
            If m_SystemError22 = True Then
                m_SystemError22 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 22, "Execute Started", False, False, "")
            End If

            If m_SystemError23 = True Then
                m_SystemError23 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 23, "Execute Started", False, False, "")
            End If

            If m_SystemError24 = True Then
                m_SystemError24 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 24, "Execute Started", False, False, "")
            End If

            If m_SystemError25 = True Then
                m_SystemError25 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 25, "Execute Started", False, False, "")
            End If

            If m_SystemError26 = True Then
                m_SystemError26 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 26, "Execute Started", False, False, "")
            End If

            If m_SystemError27 = True Then
                m_SystemError27 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 27, "Execute Started", False, False, "")
            End If

            If m_SystemError28 = True Then
                m_SystemError28 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 28, "Execute Started", False, False, "")
            End If

            If m_SystemError29 = True Then
                m_SystemError29 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 29, "Execute Started", False, False, "")
            End If

            If m_SystemError30 = True Then
                m_SystemError30 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 30, "Execute Started", False, False, "")
            End If

            If m_SystemError31 = True Then
                m_SystemError31 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 31, "Execute Started", False, False, "")
            End If

            If m_SystemError32 = True Then
                m_SystemError32 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 32, "Execute Started", False, False, "")
            End If

            If m_SystemError33 = True Then
                m_SystemError33 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 33, "Execute Started", False, False, "")
            End If

            If m_SystemError34 = True Then
                m_SystemError34 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 34, "Execute Started", False, False, "")
            End If

            If m_SystemError35 = True Then
                m_SystemError35 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 35, "Execute Started", False, False, "")
            End If

            If m_SystemError36 = True Then
                m_SystemError36 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 36, "Execute Started", False, False, "")
            End If

            If m_SystemError37 = True Then
                m_SystemError37 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 37, "Execute Started", False, False, "")
            End If

            If m_SystemError38 = True Then
                m_SystemError38 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 38, "Execute Started", False, False, "")
            End If

            If m_SystemError39 = True Then
                m_SystemError39 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 39, "Execute Started", False, False, "")
            End If

            If m_SystemError40 = True Then
                m_SystemError40 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 40, "Execute Started", False, False, "")
            End If

            If m_SystemError41 = True Then
                m_SystemError41 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 41, "Execute Started", False, False, "")
            End If

            If m_SystemError42 = True Then
                m_SystemError42 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 42, "Execute Started", False, False, "")
            End If

            If m_SystemError43 = True Then
                m_SystemError43 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 43, "Execute Started", False, False, "")
            End If

            If m_SystemError44 = True Then
                m_SystemError44 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 44, "Execute Started", False, False, "")
            End If

            If m_SystemError45 = True Then
                m_SystemError45 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 45, "Execute Started", False, False, "")
            End If

            If m_SystemError46 = True Then
                m_SystemError46 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 46, "Execute Started", False, False, "")
            End If

            If m_SystemError47 = True Then
                m_SystemError47 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 47, "Execute Started", False, False, "")
            End If

            If m_SystemError48 = True Then
                m_SystemError48 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Process Values", 48, "Execute Started", False, False, "")
            End If

            ' Exceptions raised in this block are passed on and logged as error 52 by the outer
            ' handler.
            Try

                ' The recipe and the runtime must both be active; otherwise the ElseIf below
                ' queues a close for a connection that is not already closed, and nothing else
                ' happens.
                If Me.m_RecipeActive = True And m_OPCSystemsRuntimeActive = True Then

                    ' The list of values written for logging is emptied at the start of each
                    ' active run, so its entries belong to this run only.
                    m_ValuesWrttenForLogging.Clear()

                    If m_LogRecipes = True Then Call FENREVELLogs.LogCustom("Recipe-" & m_Name, "ExecuteRecipe: Begin executing recipe.")

                    Dim AnAlarm As ClassAlarmToProcess

                    'log a starting alarm so we can calculate the time delay between recipe requests and recipe execution
                    If TimeStampIsUTC = True Then
                        ' TimeStampIsUTC chooses UtcNow or local Now here and for every other
                        ' alarm in this method. The begin-execute alarm is queued on every active
                        ' run, before the license check, so it is sent even when the run then
                        ' fails as not licensed.
                        AnAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_BeginExecute", "Operator Event", "System", 0, m_Name & " Recipe beginning execution.", True, 0, DateTime.UtcNow, 0, False, True)
                    Else
                        AnAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_BeginExecute", "Operator Event", "System", 0, m_Name & " Recipe beginning execution.", True, 0, DateTime.Now, 0, False, True)
                    End If
                    ' The alarm queue is shared, so each enqueue in this method is done under a
                    ' lock on the queue itself.
                    SyncLock FENREVELAlarms.AlarmsToProcessQueue
                        FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AnAlarm)
                    End SyncLock

                    ' Output proceeds when the license allows recipes or has not been scanned yet;
                    ' only a scanned license without recipe rights takes the failure branch.
                    If FENREVELLicense.Recipe_License = True Or FENREVELLicense.LicenseScanned = False Then 'If we do not have a license then we do not want to output anything for this recipe

                        'Raise a notification if needed
                        If m_PrevNotLicensedAlarm = True Then

                            ' m_PrevNotLicensedAlarm records that a not-licensed alarm was raised.
                            ' On the first licensed run after that, an alarm with the same name
                            ' and False in place of True is queued and the flag is cleared, so
                            ' this follow-up alarm goes out once per change of state.
                            If TimeStampIsUTC = True Then
                                AnAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_NotLicensed", "System", "System", 0, m_Name & " Recipe Licensed", False, 0, DateTime.UtcNow, 0, False, False)
                            Else
                                AnAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_NotLicensed", "System", "System", 0, m_Name & " Recipe Licensed", False, 0, DateTime.Now, 0, False, False)
                            End If

                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AnAlarm)
                            End SyncLock

                            m_PrevNotLicensedAlarm = False

                        End If

                        ' Error 51 is latched like error 50: the first licensed run after a
                        ' failure logs "Licensed" once.
                        If m_SystemError51 = True Then
                            m_SystemError51 = False
                            Call FENREVELLogs.LogSystemError(0, False, "Recipe", m_Name, "Execute Recipe", 51, "Licensed", False, False, "")
                        End If

                    Else


                        ' On every not-licensed run error 51 is logged with a stack frame, while
                        ' the alarm below is raised only on the change of state guarded by
                        ' m_PrevNotLicensedAlarm.
                        If m_LogRecipes = True Then Call FENREVELLogs.LogCustom("Recipe-" & m_Name, "****  Error: ProcessValuesMaster: Not Licensed")

                        m_SystemError51 = True
                        Call FENREVELLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Execute Recipe", 51, "Not Licensed", False, False, "", New StackFrame(0, True))

                        If m_PrevNotLicensedAlarm = False Then

                            m_PrevNotLicensedAlarm = True

                            If TimeStampIsUTC = True Then
                                AnAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_NotLicensed", "System", "System", 0, m_Name & " Recipe Not Licensed", True, 0, DateTime.UtcNow, 0, False, False)
                            Else
                                AnAlarm = New ClassAlarmToProcess(m_Name & "_Recipe_NotLicensed", "System", "System", 0, m_Name & " Recipe Not Licensed", True, 0, DateTime.Now, 0, False, False)
                            End If

                            SyncLock FENREVELAlarms.AlarmsToProcessQueue
                                FENREVELAlarms.AlarmsToProcessQueue.Enqueue(AnAlarm)
                            End SyncLock

                        End If

                        'Set the value for the error tag here
                        If m_UseTagValueForErrors = True And m_TagForErrors <> "" Then

                            If m_TagForErrors.StartsWith("\\") Then 'Write to OPCClient

                                Dim WriteTagNames(0) As String
                                Dim WriteTagValues(0) As Object

                                WriteTagNames(0) = m_TagForErrors

                                ' The error tag receives 5 here, against the 0 that StartExecute
                                ' wrote at the start of the run.
                                WriteTagValues(0) = 5

                                FENREVELClientTags.RecipeClientTags.WriteValues(WriteTagNames, WriteTagValues)

                            Else

                                FENREVELWriteTagValues.AddWriteValue(m_TagForErrors, 5)

                            End If

                        End If

                        ' The run ends here: the failure flag is set, the recipe GUID is removed
                        ' from the client tags, m_NeedsContinuousTagsSet is raised and Exit Sub
                        ' leaves the method. So m_Executing is not set, no connection is started
                        ' and the error 52 "Main OK" check at the end is skipped.
                        m_StoppedOnFailure = True  'Set the failure flag

                        'Don't continue, not licensed
                        'shutdown the connection
                        FENREVELClientTags.RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)
                        m_NeedsContinuousTagsSet = True
                        Exit Sub

                    End If


                    ' Each recipe type leaves a different m_WorkingDBFieldsArray. Only the Case
                    ' Else branch assigns m_DBFieldsForTagNames and m_DBRowsForTagNames, so OEM
                    ' and multiple-record runs keep whatever those arrays already held.
                    Select Case Me.m_RecipeType

                        Case RecipeTypes.OEM
                            ' OEM codes are compared exactly and case-sensitively. Each of the
                            ' three codes tested here empties the working fields, and any other
                            ' code leaves m_WorkingDBFieldsArray as it was.
                            If m_OEMCode = "VisionarySchedule" Then

                                If m_LogRecipes = True Then Call FENREVELLogs.LogCustom("Recipe-" & m_Name, "ExecuteRecipe: Begin VisionarySchedule Recipe.")

                                ReDim m_WorkingDBFieldsArray(-1)

                            End If

                            If m_OEMCode = "VisionaryMasterControlParameters" Then

                                If m_LogRecipes = True Then Call FENREVELLogs.LogCustom("Recipe-" & m_Name, "ExecuteRecipe: Begin VisionaryMasterControlParameters Recipe.")

                                ReDim m_WorkingDBFieldsArray(-1)

                            End If

                            If m_OEMCode = "VisionaryPIDSettings" Then

                                If m_LogRecipes = True Then Call FENREVELLogs.LogCustom("Recipe-" & m_Name, "ExecuteRecipe: Begin VisionaryPIDSettings Recipe.")

                                ReDim m_WorkingDBFieldsArray(-1)

                            End If

                        Case RecipeTypes.MultipleRecords, RecipeTypes.QueuedMultipleRecord

                            If m_LogRecipes = True Then Call FENREVELLogs.LogCustom("Recipe-" & m_Name, "ExecuteRecipe: Begin Multiple Records Recipe.")

                            Dim TempTagArray() As String = Array.Empty(Of String)
                            ' ReDim(1) gives two slots: index 0 holds the tag name column as
                            ' string data and index 1 the tag value column as double data, both
                            ' sized 255 and sharing the same empty tag array.
                            ReDim m_WorkingDBFieldsArray(1)

                            Dim at As New ClassDBField(m_TagNameField, TempTagArray, ClassFENREVELProperties.DataTypeDBTypes.StringData, 255, False)
                            m_WorkingDBFieldsArray(0) = at
                            at = New ClassDBField(m_TagValueField, TempTagArray, ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData, 255, False)
                            m_WorkingDBFieldsArray(1) = at
                        Case Else
                            If m_LogRecipes = True Then Call FENREVELLogs.LogCustom("Recipe-" & m_Name, "ExecuteRecipe: Begin Queued or Wide Table Recipe.")

                            'first copy the fields array so that we can alter the names as needed
                            ' Later steps change Tags on the entries of m_WorkingDBFieldsArray, so
                            ' this copy is refilled with copies of the fields of m_DBFieldsArray on every run.
                            m_WorkingDBFieldsArray = GetCopyOfExistingFields()

                            ' tempTagFields gets one extra field for each #DB-VALUE: marker and
                            ' tempRowFields one for each #DB-ROW marker; each extra field records
                            ' the index of its source field.
                            Dim tempTagFields As New List(Of ClassDBField)
                            Dim tempRowFields As New List(Of ClassDBField)
                            Dim tempUnixBasetime As New Dictionary(Of String, Object)


                            Dim FieldLoop As Integer

                            'Check the tags to see if they collect anything by tag name, need to replace the name with the tag value
                            For FieldLoop = 0 To m_WorkingDBFieldsArray.GetLength(0) - 1


                                ' Markers are expanded on Tags(0) only, in a fixed order:
                                ' #TAG-VALUE: first, then #DB-FIELD#, then #DB-VALUE:, then
                                ' #DB-ROW. Each test reads Tags(0) again, so later markers see the
                                ' text already rewritten by earlier ones.
                                ADBField = m_WorkingDBFieldsArray(FieldLoop)

                                ' Markers are found case-insensitively through ToUpper, but the
                                ' text to replace is cut from the original string, so it keeps its
                                ' original case and matches exactly in Replace.
                                If ADBField.Tags(0).ToUpper.Contains("#TAG-VALUE:") = True Then

                                    Dim NewWriteString As String
                                    Dim TagName As String

                                    'update the fields to be logged if they have tag values
                                    TagName = ADBField.Tags(0)

                                    NewWriteString = TagName

                                    ' Example: Tags(0) "Level #TAG-VALUE:Tank1:0.00# m".
                                    ' TestCommand becomes "#TAG-VALUE:Tank1:0.00#", and removing
                                    ' the 11-character marker leaves "Tank1:0.00# m". TagStr
                                    ' "Tank1:0.00" splits into tag "Tank1" and format "0.00", and
                                    ' TagName moves on to " m". A reading of 3.456 gives "Level
                                    ' 3.46 m".
                                    Do While TagName.ToUpper.Contains("#TAG-VALUE:")

                                        Dim StartPos As Integer = TagName.ToUpper.IndexOf("#TAG-VALUE:")
                                        ' TagName is parsed and shortened on each pass, while
                                        ' NewWriteString keeps the full text and receives the
                                        ' replacements.
                                        Dim TestCommand As String = TagName.Remove(0, StartPos + 1)
                                        TagName = TagName.Remove(0, StartPos + 11)

                                        StartPos = TestCommand.IndexOf("#")

                                        If StartPos > -1 Then
                                            TestCommand = "#" & TestCommand.Remove(StartPos) & "#"
                                        End If

                                        ' Without a closing "#" after the marker, the loop stops
                                        ' and the rest of the text stays as written.
                                        StartPos = TagName.IndexOf("#")
                                        If StartPos > -1 Then

                                            ' An empty tag name, a read that returns Nothing, a
                                            ' quality other than 0, or any exception while
                                            ' parsing, reading or converting all leave the text
                                            ' "Invalid Tag Specified" in place of the marker.
                                            Dim ReplaceWith As String = "Invalid Tag Specified"

                                            Try
                                                Dim TagStr As String = TagName.Remove(StartPos)
                                                TagName = TagName.Remove(0, TagStr.Length + 1)
                                                StartPos = TagStr.IndexOf(":")
                                                Dim ATestStr As String = TagStr
                                                Dim ExtractedFormat As String = ""
                                                If StartPos > -1 Then
                                                    TagStr = TagStr.Remove(StartPos)
                                                    ExtractedFormat = ATestStr.Remove(0, TagStr.Length + 1)
                                                End If
                                                If TagStr <> "" Then

                                                    Dim TempTagName(0) As String
                                                    TempTagName(0) = TagStr

                                                    ' One tag is read synchronously. The returned object
                                                    ' array holds values at index 1 and quality codes at
                                                    ' index 2, and a value is used only when its quality
                                                    ' is 0.
                                                    Dim ReturnedTagData As Object = FENREVELTags.SyncReadTags("<internal-access-key>", "", TempTagName, False, True)
                                                    If ReturnedTagData IsNot Nothing Then
                                                        Dim ReturnedArray() As Object = CType(ReturnedTagData, Object())
                                                        Dim ReadData() As Object = CType(ReturnedArray(1), Object())
                                                        Dim ReadQualities() As Integer = CType(ReturnedArray(2), Integer())

                                                        If ReadQualities(0) = 0 Then
                                                            If ExtractedFormat = "" Then
                                                                ReplaceWith = CStr(ReadData(0))
                                                            Else
                                                                ' A format sends the value through CDbl, so the tag
                                                                ' must convert to Double and the format must be a
                                                                ' .NET numeric format string; otherwise the catch
                                                                ' puts in the invalid text.
                                                                ReplaceWith = CDbl(ReadData(0)).ToString(ExtractedFormat)
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ReplaceWith = "Invalid Tag Specified"
                                            End Try
                                            ' Every occurrence of this exact marker text in
                                            ' NewWriteString is replaced in this one call.
                                            NewWriteString = NewWriteString.Replace(TestCommand, ReplaceWith)

                                        Else
                                            Exit Do
                                        End If
                                    Loop

                                    Dim StringArray(0) As String
                                    StringArray(0) = NewWriteString
                                    ' The expanded text becomes the only entry of Tags, so any
                                    ' further tags of this field are dropped.
                                    ADBField.Tags = StringArray

                                End If

                                If ADBField.Tags(0).ToUpper.Contains("#DB-FIELD#") = True Then

                                    Dim TagName As String

                                    'update the fields to be logged if the field names were requested rather than entered.
                                    TagName = ADBField.Tags(0)

                                    ' Example: Tags(0) "Line1.#DB-FIELD#.Temp" on a field whose
                                    ' DBFieldName is "Zone" becomes "Line1.Zone.Temp". Replace
                                    ' swaps all markers with the same spelling at once, and the
                                    ' loop ends when no marker remains in any case.
                                    Do While TagName.ToUpper.Contains("#DB-FIELD#")

                                        Dim StartPos As Integer = TagName.ToUpper.IndexOf("#DB-FIELD#")
                                        Dim TestCommand As String = TagName.Remove(0, StartPos + 1)

                                        StartPos = TestCommand.IndexOf("#")

                                        If StartPos > -1 Then
                                            TestCommand = "#" & TestCommand.Remove(StartPos) & "#"
                                        End If

                                        TagName = TagName.Replace(TestCommand, ADBField.DBFieldName)

                                    Loop

                                    Dim StringArray(0) As String
                                    StringArray(0) = TagName
                                    ADBField.Tags = StringArray

                                End If

                                If ADBField.Tags(0).ToUpper.Contains("#DB-VALUE:") = True Then

                                    Dim NewWriteString As String
                                    Dim TagName As String

                                    'update the fields to be logged if they have tag values
                                    TagName = ADBField.Tags(0)

                                    ' Example: "#DB-VALUE:BatchTemp:Double:0.0#". Removing the
                                    ' 10-character marker leaves "BatchTemp:Double:0.0#…", which
                                    ' splits into name "BatchTemp", type "Double" and OutputFormat
                                    ' "0.0". An extra field is made only when both the name and
                                    ' the type are non-empty.
                                    Do While TagName.ToUpper.Contains("#DB-VALUE:")

                                        Dim StartPos As Integer = TagName.ToUpper.IndexOf("#DB-VALUE:")
                                        Dim TestCommand As String = TagName.Remove(0, StartPos + 1)
                                        TagName = TagName.Remove(0, StartPos + 10)

                                        StartPos = TestCommand.IndexOf("#")

                                        If StartPos > -1 Then
                                            TestCommand = "#" & TestCommand.Remove(StartPos) & "#"
                                        End If

                                        StartPos = TagName.IndexOf("#")
                                        If StartPos > -1 Then

                                            Dim TagStr As String = TagName.Remove(StartPos)
                                            TagName = TagName.Remove(0, TagStr.Length + 1)
                                            StartPos = TagStr.IndexOf(":")
                                            Dim ATestStr As String = TagStr
                                            Dim OutputFormat As String = ""
                                            If StartPos > -1 Then
                                                TagStr = TagStr.Remove(StartPos)
                                            End If
                                            ATestStr = ATestStr.Remove(0, TagStr.Length + 1)

                                            StartPos = ATestStr.IndexOf(":")
                                            If StartPos > -1 Then
                                                OutputFormat = ATestStr
                                                ATestStr = ATestStr.Remove(StartPos)
                                                OutputFormat = OutputFormat.Remove(0, ATestStr.Length + 1)
                                            End If

                                            If TagStr <> "" And ATestStr <> "" Then

                                                Dim DataType As ClassFENREVELProperties.DataTypeDBTypes
                                                ' The column name goes through CleanDBFieldName for
                                                ' the provider type, and the cleaned name becomes
                                                ' the new field's name.
                                                TagStr = FENREVELDataLog.CleanDBFieldName(TagStr, True, m_DataLogProviderType, False, False, CleanDBFieldTypes.Complete)
                                                NewWriteString = TagStr

                                                ' Type names are matched case-insensitively, and any
                                                ' name not listed falls back to string data.
                                                Select Case ATestStr.ToUpper

                                                    Case "INTEGER"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.IntegerData
                                                    Case "DOUBLE"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.DoubleFloatData
                                                    Case "BOOLEAN"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.BooleanData
                                                    Case "DATE/TIME"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.DateTimeData
                                                    Case "SINGLE"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.SingleFloatData
                                                    Case "LONG"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.LongInteger
                                                    Case "SHORT"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.ShortInteger
                                                    Case "SBYTE"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.SByteInteger
                                                    Case "STRING"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.StringData
                                                    Case "NCHAR"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.NChar
                                                    Case "VARCHAR"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.Varchar
                                                    Case "NVARCHAR"
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.NVarchar
                                                    Case Else
                                                        DataType = ClassFENREVELProperties.DataTypeDBTypes.StringData
                                                End Select


                                                ' The new field carries the source field's current
                                                ' tags, the source index in m_WorkingDBFieldsArray,
                                                ' the full marker text and the output format. The
                                                ' source field stays in the working array and its
                                                ' tags are not rewritten here.
                                                Dim at As New ClassDBField(NewWriteString, ADBField.Tags, DataType, 255, False)
                                                at.RecipeWorkingFieldsIndexForTagNames = FieldLoop
                                                at.RecipeDBValueString = TestCommand
                                                at.RecipeDBValueFormat = OutputFormat
                                                tempTagFields.Add(at)

                                            End If

                                        Else
                                            Exit Do
                                        End If
                                    Loop

                                End If


                                If ADBField.Tags(0).ToUpper.Contains("#DB-ROW") = True Then

                                    Dim TagName As String

                                    'update the fields to be logged if they have tag values
                                    TagName = ADBField.Tags(0)

                                    ' Example: "#DB-ROW:Total#" gives TestCommand
                                    ' "#DB-ROW:Total#"; removing the 7-character marker leaves
                                    ' ":Total#…", so RowType is "Total". A bare "#DB-ROW#" gives
                                    ' an empty RowType, and so does text after "#DB-ROW" that does
                                    ' not start with ":".
                                    Do While TagName.ToUpper.Contains("#DB-ROW")

                                        Dim RowType As String = ""

                                        Dim StartPos As Integer = TagName.ToUpper.IndexOf("#DB-ROW")
                                        Dim TestCommand As String = TagName.Remove(0, StartPos + 1)
                                        TagName = TagName.Remove(0, StartPos + 7)

                                        StartPos = TestCommand.IndexOf("#")

                                        If StartPos > -1 Then
                                            TestCommand = "#" & TestCommand.Remove(StartPos) & "#"
                                        End If

                                        StartPos = TagName.IndexOf("#")

                                        If StartPos > -1 Then

                                            RowType = TagName.Remove(StartPos)
                                            TagName = TagName.Remove(0, RowType.Length + 1)
                                            If RowType.StartsWith(":") Then
                                                RowType = RowType.Remove(0, 1)
                                            Else
                                                RowType = ""
                                            End If

                                            ' Every row field is named "DB-ROW" with integer type,
                                            ' and its RowType is stored in RecipeDBValueFormat.
                                            Dim at As New ClassDBField("DB-ROW", ADBField.Tags, ClassFENREVELProperties.DataTypeDBTypes.IntegerData, 255, False)
                                            at.RecipeWorkingFieldsIndexForTagNames = FieldLoop
                                            at.RecipeDBValueString = TestCommand
                                            at.RecipeDBValueFormat = RowType
                                            tempRowFields.Add(at)

                                        Else
                                            Exit Do
                                        End If
                                    Loop

                                End If

                            Next

                            ' Both arrays are rebuilt from scratch on each run of this branch, so
                            ' markers removed from the configuration no longer produce extra
                            ' fields.
                            m_DBFieldsForTagNames = tempTagFields.ToArray
                            m_DBRowsForTagNames = tempRowFields.ToArray

                    End Select

                    ' Continuous recipes keep one connection: a new one starts only when none is
                    ' pending and either the current one is not open or m_DBConnNeedsRestart asks
                    ' for a restart. Other execution types start a connection on every run. In
                    ' both cases the restart flag is cleared before StartDBConn.
                    If m_ExecutionType = ExecutionTypes.Continuous Then
                        'Start a connection if one is not pending or open, or if a restart was requested
                        If RecipeConn_ConnectionState <> ConnectionStateTypes.Pending AndAlso (RecipeConn_ConnectionState <> ConnectionStateTypes.Open Or m_DBConnNeedsRestart) Then
                            m_DBConnNeedsRestart = False
                            StartDBConn()
                        End If
                    Else
                        m_DBConnNeedsRestart = False
                        StartDBConn()
                    End If

                    ' m_Executing is set only on the active, licensed path, after the fields are
                    ' built and the connection step has run.
                    m_Executing = True

                ElseIf RecipeConn_ConnectionState <> ConnectionStateTypes.Closed Then

                    'close any open connection
                    If m_LogRecipes = True Then Call FENREVELLogs.LogCustom("Recipe-" & m_Name, "Closing Connection as Recipe no longer active.")
                    ' The close request is two queue entries, the command string followed by an
                    ' empty parameter array, added under one lock so no other entry can land
                    ' between them; the three flags then signal that data is waiting.
                    SyncLock DataToSendQueue
                        DataToSendQueue.Enqueue("CloseConnection")
                        Dim Paramaters() As Object = Array.Empty(Of Object)
                        DataToSendQueue.Enqueue(Paramaters)
                    End SyncLock
                    NewDataAvialble = True
                    NewRecipeDataToSend_45 = True
                    NewRecipeDataToSend_Local = True

                End If

            Catch ex As Exception
                Throw
            End Try

            ' Error 52 is latched like error 50. An exception anywhere in this method, including
            ' one rethrown from the inner block, sets it, and the next run that reaches this point
            ' logs "Main OK" once. Runs that leave through the not-licensed Exit Sub never reach
            ' this check.
            If m_SystemError52 = True Then
                m_SystemError52 = False
                Call FENREVELLogs.LogSystemError(0, False, "Recipe", Me.m_Name, "Execute Recipe", 52, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            m_SystemError52 = True
            Call FENREVELLogs.LogSystemErrorWithStack(0, True, "Recipe", Me.m_Name, "Execute Recipe", 52, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try

    End Sub

#End Region

End Class
