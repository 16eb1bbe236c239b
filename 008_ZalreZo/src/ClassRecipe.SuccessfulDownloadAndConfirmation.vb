' Finishes a recipe run once its download is believed successful, and records success or failure.
' SuccessfulDownload clears the waiting and compare flags and queues a fixed batch of alarm
' records whose messages report each checked condition as good. It then does one of three things:
' for queued recipes it queues a delete of the consumed rows, for the OEM schedule recipe it
' queues a follow-up select, and for any other recipe it calls SetConfirmation directly.
' SetConfirmation raises success or failure alarms, writes the confirmation and error-code tags,
' and may queue a CloseConnection command. Every database command goes into DataToSendQueue as a
' command-name string followed by an object array of arguments, and the three new-data flags are
' raised after that. Startup runs the ProcessTagValue handlers in a fixed sequence.
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports Google.Protobuf.Collections
Imports Newtonsoft.Json.Linq
Imports BrilaRel

Partial Public Class ClassRecipe
    Implements Runtime.Serialization.ISerializable

#Region "System Errors"
#End Region

#Region "Recipe Status"


    ''' <summary>
    ''' Only the Else branch at the end calls SetConfirmation. The queued and OEM branches just
    ''' enqueue database work and return without confirming.
    ''' </summary>
    Private Sub SuccessfulDownload()
        'This runs when we believe the download on a recipe was successful.
        'If the Execute tag is ONCE then we need to set the execute tag back to false.
        'We also might need to set a tag for Confirmation that the recipe completed Successfully.
        'resets the Timeout Tag and Timeout tag to false if they are defined.

        Try
            'This is a very stupid thing to do but the user requested it and created so many recipes relying on the bit to want to change it ugggggg

            If m_WriteAlwaysWithNoCheck = False And (m_ExecutionType <> ExecutionTypes.Continuous And m_KeepDBConnectionOpen = False) Then
                ' The client GUID is removed only when all three conditions hold:
                ' m_WriteAlwaysWithNoCheck is off, the recipe is not Continuous, and the DB
                ' connection is not kept open. A continuous or kept-open recipe keeps its
                ' registration.
                RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)

            End If

            If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessfulDownload")
            ' Both flags are cleared before anything that can throw. A failure later in the method
            ' still leaves the run marked as no longer waiting or comparing.
            m_WaitingForCompletion = False
            m_CompareFinalValues = False

            ' The whole batch is enqueued under one lock, so other writers that lock
            ' AlarmsToProcessQueue cannot interleave their records with these.
            SyncLock AlarmsToProcessQueue
                Dim AlarmToStore As ClassAlarmToProcess

                ' Every record in this batch is built the same way and differs only in alarm name
                ' and message. TimeStampIsUTC selects only the clock, Date.UtcNow or Date.Now, and
                ' all other arguments stay identical.
                If TimeStampIsUTC Then
                    ' The sixth constructor argument is False for all of these records, while the
                    ' not-successful record in SetConfirmation passes True for its alarm name.
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_Timeout", "System", "System", 0, m_Name & " Recipe completed within Timeout", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_Timeout", "System", "System", 0, m_Name & " Recipe completed within Timeout", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_TimeoutTag", "System", "System", 0, m_Name & " Recipe Tag reported in.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_TimeoutTag", "System", "System", 0, m_Name & " Recipe Tag reported in.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)


                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_NoTagsToWrite", "System", "System", 0, m_Name & " There were tags to write.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_NoTagsToWrite", "System", "System", 0, m_Name & " There were tags to write.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotIn", "System", "System", 0, m_Name & " All values reported in.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotIn", "System", "System", 0, m_Name & " All values reported in.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_TagValueNotEqual", "System", "System", 0, m_Name & " Value is the same as the target.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_TagValueNotEqual", "System", "System", 0, m_Name & " Value is the same as the target.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_ValueCompareException", "System", "System", 0, m_Name & " Success in comaparing Values", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_ValueCompareException", "System", "System", 0, m_Name & " Success in comaparing Values", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotSetupToWrite", "System", "System", 0, m_Name & " All Tags setup to write.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotSetupToWrite", "System", "System", 0, m_Name & " All Tags setup to write.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_DBValueIsBad", "System", "System", 0, m_Name & " DB Field Read Value is Good.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_DBValueIsBad", "System", "System", 0, m_Name & " DB Field Read Value is Good.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_AllValuesGoodWithTimeout", "System", "System", 0, m_Name & " All of the values worked out with no timeout.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_AllValuesGoodWithTimeout", "System", "System", 0, m_Name & " All of the values worked out with no timeout.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Successful ", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesMultipleRecordsException", "System", "System", 0, m_Name & " ReadValues: MultipleRecords Successful ", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: Successful ", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_ReadValuesException", "System", "System", 0, m_Name & " ReadValues: Successful ", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_DBFieldQuality", "System", "System", 0, m_Name & " WriteValues: All of the fields read from the database have a good value.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_DBFieldQuality", "System", "System", 0, m_Name & " WriteValues: All of the fields read from the database have a good value.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotSetupForWrite", "System", "System", 0, m_Name & " WriteValues: All tags are setup to write.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_OneOrMoreTagsNotSetupForWrite", "System", "System", 0, m_Name & " WriteValues: All tags are setup to write.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_CheckFinalValuesOneOrMoreTagsNotSetup", "System", "System", 0, m_Name & " CheckFinalValues: All tags are setup to write.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_CheckFinalValuesOneOrMoreTagsNotSetup", "System", "System", 0, m_Name & " CheckFinalValues: All tags are setup to write.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_CheckFinalValuesDBValueQuality", "System", "System", 0, m_Name & " CheckFinalValues: Database Read Values are Good.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_CheckFinalValuesDBValueQuality", "System", "System", 0, m_Name & " CheckFinalValues: Database Read Values are Good.", False, 0, Date.Now, 0, False, False)
                End If

                AlarmsToProcessQueue.Enqueue(AlarmToStore)

            End SyncLock


            ' Queued and QueuedMultipleRecord recipes delete the rows they consumed. Queued
            ' removes one row, and QueuedMultipleRecord removes every row matched by the delete
            ' query string.
            If m_RecipeType = RecipeTypes.Queued Or RecipeType = RecipeTypes.QueuedMultipleRecord Then
                Dim SelectString As String

                ' A single-row delete needs different syntax for each provider, so the statement
                ' is chosen by m_DBProvider. An empty m_QueryStringForDelete means the first row
                ' of the table, with no filter.
                If m_RecipeType = RecipeTypes.Queued Then
                    Select Case m_DBProvider
                        Case DBProviderTypes.MSAccess
                            If m_QueryStringForDelete = "" Then
                                ' Access cannot put TOP on DELETE directly, so the limit goes in a
                                ' subquery and any query string follows the closing parenthesis.
                                SelectString = "DELETE FROM (SELECT TOP 1 * FROM " & m_TableNameCompleteFinal & ")"
                            Else
                                SelectString = "DELETE FROM (SELECT TOP 1 * FROM " & m_TableNameCompleteFinal & ") " & m_QueryStringForDelete
                            End If
                        Case DBProviderTypes.Oracle
                            If m_QueryStringForDelete = "" Then
                                SelectString = "DELETE FROM " & m_TableNameCompleteFinal & " WHERE ROWNUM=1"
                            Else
                                ' " AND ROWNUM=1" is appended after the query string, so the
                                ' string must end in a condition that AND can extend. Example:
                                ' table Orders with "WHERE Done=1" gives "DELETE FROM Orders WHERE
                                ' Done=1 AND ROWNUM=1".
                                SelectString = "DELETE FROM " & m_TableNameCompleteFinal & " " & m_QueryStringForDelete & " AND ROWNUM=1"
                            End If
                        Case Else
                            If m_QueryStringForDelete = "" Then
                                ' Every other provider uses the DELETE TOP (1) form. Example:
                                ' table T with query string "WHERE Id=5" gives "DELETE TOP (1)
                                ' FROM T WHERE Id=5".
                                SelectString = "DELETE TOP (1) FROM " & m_TableNameCompleteFinal

                            Else
                                SelectString = "DELETE TOP (1) FROM " & m_TableNameCompleteFinal & " " & m_QueryStringForDelete

                            End If
                    End Select

                Else
                    ' This statement has no row limit, so an empty m_QueryStringForDelete deletes
                    ' every row in m_TableNameCompleteFinal.
                    If m_QueryStringForDelete = "" Then
                        SelectString = "DELETE FROM " & m_TableNameCompleteFinal
                    Else
                        SelectString = "DELETE FROM " & m_TableNameCompleteFinal & " " & m_QueryStringForDelete
                    End If
                End If

                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessfulDownload: Queued SelectString: " & SelectString)

                ' The command name and its one-element argument array are enqueued back to back
                ' inside one lock. This keeps the pair adjacent for anyone reading the queue as
                ' name followed by arguments.
                SyncLock DataToSendQueue
                    DataToSendQueue.Enqueue("DeleteRecord")
                    Dim TempArray(0) As Object
                    TempArray(0) = SelectString
                    DataToSendQueue.Enqueue(TempArray)
                End SyncLock

                ' These flags are set only after the command pair is already in the queue.
                NewDataAvialble = True
                NewRecipeDataToSend_45 = True
                NewRecipeDataToSend_Local = True

            ElseIf m_RecipeType = RecipeTypes.OEM And m_OEMCode = "VisionarySchedule" Then
                ' The schedule row is looked up by the execute ID formatted with the "0" pattern,
                ' which drops any decimal places (e.g. 42 gives "WHERE ExecuteID = 42"). The
                ' queued command carries the query together with the OEM code.
                Dim SelectString As String

                '****    Process VisionarySchedule    ****

                SelectString = "SELECT * FROM " & m_TableNameCompleteFinal & " WHERE ExecuteID = " & m_VisionaryDataArrays.m_VisionaryScheduleExecuteID.ToString("0")

                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessDownload SelectString 1:" & SelectString)

                SyncLock DataToSendQueue
                    DataToSendQueue.Enqueue("SuccessfulDownload")
                    ' Element 0 is the select statement and element 1 is the OEM code. Code that
                    ' reads this command's arguments depends on that order.
                    Dim TempObject(1) As Object
                    TempObject(0) = SelectString
                    TempObject(1) = m_OEMCode

                    DataToSendQueue.Enqueue(TempObject)
                End SyncLock

                NewDataAvialble = True
                NewRecipeDataToSend_45 = True
                NewRecipeDataToSend_Local = True

            Else
                ' Recipe types that are neither queued nor the OEM schedule are confirmed as
                ' successful right away.
                SetConfirmation(True)
            End If


            ' Error 66 is set only by the Catch below. The next pass that gets this far clears it
            ' and logs a single "Main OK", so recovery is reported once per failure episode.
            If m_SystemError66 = True Then
                m_SystemError66 = False
                LogSystemError(0, False, "Recipe", m_Name, "SuccessfulDownload", 66, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' An exception skips every step after the one that threw. For example, if alarm
            ' queueing fails, the delete or confirmation is never queued for this run.
            m_SystemError66 = True
            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "SuccessfulDownload", 66, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    ''' <summary>
    ''' Called with True to confirm success or False to report failure. Both outcomes share the
    ''' error-tag write, the client-reset handling and the possible connection close that follow the
    ''' If block.
    ''' </summary>
    Private Sub SetConfirmation(ByVal SetConfirmationBit As Boolean)

        Try

            If SetConfirmationBit = True Then
                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SuccessfulDownload: Recipe Completed Successfully.")

                Dim AlarmToStore As ClassAlarmToProcess

                If TimeStampIsUTC Then
                    ' Unlike the batch in SuccessfulDownload, each alarm here is locked and
                    ' enqueued separately, so another writer may slip a record between the two.
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_SucessfulDownloadFailure", "System", "System", 0, m_Name & " Recipe Completed Successfully.", False, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_SucessfulDownloadFailure", "System", "System", 0, m_Name & " Recipe Completed Successfully.", False, 0, Date.Now, 0, False, False)
                End If

                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(AlarmToStore)
                End SyncLock

                If TimeStampIsUTC Then
                    ' This record uses the "Operator Event" category and passes True in the sixth
                    ' and last arguments, where the records above pass False.
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_EndExecute", "Operator Event", "System", 0, m_Name & " Recipe completed execution.", True, 0, Date.UtcNow, 0, False, True)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_EndExecute", "Operator Event", "System", 0, m_Name & " Recipe completed execution.", True, 0, Date.Now, 0, False, True)
                End If

                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(AlarmToStore)
                End SyncLock

                ' The confirmation tag is written only when enabled and named. A name starting
                ' with "\\" is written at once through RecipeClientTags as single-element arrays,
                ' and any other name is handed to AddWriteValue.
                If m_UseTagValueForConfirmation = True And m_TagForConfirmation <> "" Then

                    If m_TagForConfirmation.StartsWith("\\") Then
                        Dim TestFullPathAndNameOfTag(0) As String
                        Dim TestValuesArray(0) As Object

                        TestFullPathAndNameOfTag(0) = m_TagForConfirmation
                        TestValuesArray(0) = True

                        RecipeClientTags.WriteValues(TestFullPathAndNameOfTag, TestValuesArray)
                    Else
                        AddWriteValue(m_TagForConfirmation, True)
                    End If
                End If

                ' Error 67 is set only by the failure branch. The next successful confirmation
                ' clears it and logs the recovery once.
                If m_SystemError67 = True Then
                    m_SystemError67 = False
                    LogSystemError(0, False, "Recipe", m_Name, "Set Confirmation", 67, "Recipe Completed Successfully.", False, False, "")
                End If

            Else
                If m_LogRecipes Then
                    LogCustom("Recipe-" & m_Name, "****  Error: SuccessfulDownload: Recipe Did Not Complete Successfully.")
                End If

                ' The flag is set before logging, so the next successful confirmation knows to
                ' report recovery.
                m_SystemError67 = True
                LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Set Confirmation", 67, "Recipe Did Not Complete Successfully.", False, False, "", New StackFrame(0, True))

                Dim AlarmToStore As ClassAlarmToProcess

                If TimeStampIsUTC Then
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_SucessfulDownloadFailure", "System", "System", 0, m_Name & " Recipe Did Not Complete Successfully.", True, 0, Date.UtcNow, 0, False, False)
                Else
                    AlarmToStore = New ClassAlarmToProcess(m_Name & "_Recipe_SucessfulDownloadFailure", "System", "System", 0, m_Name & " Recipe Did Not Complete Successfully.", True, 0, Date.Now, 0, False, False)
                End If

                SyncLock AlarmsToProcessQueue
                    AlarmsToProcessQueue.Enqueue(AlarmToStore)
                End SyncLock
            End If

            ' The error tag receives 0 on success and 4 on failure, and failure also sets
            ' m_StoppedOnFailure. Example: SetConfirmation(False) with a "\\"-prefixed error tag
            ' writes 4 directly through RecipeClientTags. The same call with a plain tag name
            ' queues 4 through AddWriteValue.
            If m_UseTagValueForErrors = True And m_TagForErrors <> "" Then
                If m_TagForErrors.StartsWith("\\") Then
                    Dim TestFullPathAndNameOfTag(0) As String
                    Dim TestValuesArray(0) As Object

                    TestFullPathAndNameOfTag(0) = m_TagForErrors
                    If SetConfirmationBit = True Then
                        TestValuesArray(0) = 0
                    Else
                        m_StoppedOnFailure = True
                        TestValuesArray(0) = 4
                    End If


                    RecipeClientTags.WriteValues(TestFullPathAndNameOfTag, TestValuesArray)

                Else
                    If SetConfirmationBit = True Then
                        AddWriteValue(m_TagForErrors, 0)
                    Else
                        m_StoppedOnFailure = True
                        AddWriteValue(m_TagForErrors, 4)
                    End If
                End If
            End If

            ' This block runs for non-continuous recipes that don't keep the connection open, and
            ' also whenever a client reset was requested. It marks the continuous tags as needing
            ' to be set again and consumes the reset request.
            If (m_ExecutionType <> ExecutionTypes.Continuous And m_KeepDBConnectionOpen = False) Or m_NeedsClientReset = True Then


                m_NeedsContinuousTagsSet = True
                m_NeedsClientReset = False
            End If

            ' Only non-continuous recipes that close their connection queue CloseConnection, and
            ' PostgreSQL is excluded even then. Continuous or kept-open recipes leave the
            ' connection alone.
            If (m_ExecutionType <> ExecutionTypes.Continuous And m_KeepDBConnectionOpen = False) And DBProvider <> DBProviderTypes.PostgreSQL Then 'Postgres only closes a connection with DBWrite_CloseCheck

                If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "SetConfirmation: CloseConnection")

                SyncLock DataToSendQueue
                    DataToSendQueue.Enqueue("CloseConnection")
                    ' Declaring the bound as -1 gives a zero-length array. The command is still
                    ' followed by an argument entry, just an empty one.
                    Dim TempArray(-1) As Object
                    DataToSendQueue.Enqueue(TempArray)
                End SyncLock

                NewDataAvialble = True
                NewRecipeDataToSend_45 = True
                NewRecipeDataToSend_Local = True
            End If

            ' Error 68 tracks exceptions in this method only. It is cleared with one "Main OK" log
            ' on the next pass that reaches this point.
            If m_SystemError68 = True Then
                m_SystemError68 = False
                LogSystemError(0, False, "Recipe", m_Name, "Set Confirmation", 68, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            m_SystemError68 = True
            LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Set Confirmation", 68, "Main Exception: " & ex.Message, False, False, "", New StackFrame(0, True))
        End Try
    End Sub

    'This runs after the recipe is read in and then started.
    '   This will set the tags need depending on the properties.
    Friend Sub Startup()
        ' The activation tag is processed first, and the execute, server, database, table and
        ' query-string handlers then run one after another.
        ProcessTagValueToActivateRecipe()

        ProcessTagValueForExecute()
        ProcessTagValueForDBServerName()
        ProcessTagValueForDatabaseName()
        ProcessTagValueForTableName()
        ProcessTagValueForQueryString()

    End Sub


#End Region


End Class
