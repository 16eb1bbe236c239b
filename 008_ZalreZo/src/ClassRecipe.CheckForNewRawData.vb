' Drains the queued raw data-change batches under a lock and applies each incoming value to the
' recipe's waiting state. Values go into set-point inputs and tag entries. Tag values are compared
' against the working database field values, with an optional float deadband, to set each tag's
' match flag. Each pass then checks three conditions: complete set-point inputs start
' ExecuteRecipe, all tags having values starts WriteValues, and all tags matched (after all
' writes) starts CheckFinalValues. The raw queue, m_colTags and m_SPInputValues are each guarded
' by SyncLock. Error 19 is logged when an exception occurs and logged as recovered on the next
' successful pass.
Imports System.Data.Common
Imports System.Runtime.Serialization
Imports Microsoft.VisualBasic.FileIO

Partial Class ClassRecipe : Implements ISerializable



    Private Sub CheckForNewRawData()

        Try

            Dim DataChangeValues() As Object

            ' Takes a snapshot of the queue and clears it inside the lock, so producers can keep
            ' adding batches while this pass works on the copy. Batches that arrive later wait for
            ' the next call. Exit Sub here still releases the lock.
            SyncLock DataChangeRawValues
                If DataChangeRawValues.Count < 1 Then Exit Sub

                ReDim DataChangeValues(DataChangeRawValues.Count - 1)

                DataChangeRawValues.CopyTo(DataChangeValues, 0)
                DataChangeRawValues.Clear()
            End SyncLock

            Dim ArrayValue() As Object
            Dim ArrayValues() As Object
            Dim EventWithValues As Integer
            Dim totalNumValues As Integer = 0
            Dim valueItemCount As Integer

            ' Each snapshot entry is an array of flat arrays, and each flat array holds five slots
            ' per value. A length of 10 gives 2 values. This first loop only counts values to
            ' decide whether any work exists.
            For Each ArrayValue In DataChangeValues
                If ArrayValue IsNot Nothing Then
                    For Each ArrayValues In ArrayValue
                        EventWithValues = CInt(ArrayValues.GetLength(0) / 5)
                        totalNumValues += EventWithValues
                    Next
                End If
            Next


            ' An empty pass returns before any state changes, including the error-19 recovery log
            ' further down.
            If totalNumValues < 1 Then Exit Sub

            ' The queue was already cleared, so batches drained while stopped on failure are
            ' discarded rather than kept for later.
            If m_StoppedOnFailure Then Exit Sub


            Dim sb As New System.Text.StringBuilder
            sb.AppendLine("Recipe: CheckForNewRawData")

            If m_WaitingForSPValues Or m_WaitingForValues Or m_WaitingForFinalValues Then

                Dim tempTagGUID As String
                Dim tempTagValue As Object
                Dim tempTagValueIn As Boolean


                ' Nested lock order is m_colTags first, then m_SPInputValues. The later completion
                ' checks take each lock again on its own.
                SyncLock m_colTags
                    SyncLock m_SPInputValues
                        For Each ArrayValue In DataChangeValues
                            If ArrayValue Is Nothing Then Continue For
                            For Each ArrayValues In ArrayValue
                                EventWithValues = CInt(ArrayValues.GetLength(0) / 5)
                                If EventWithValues > 0 Then
                                    For valueItemCount = 0 To (EventWithValues - 1)
                                        ' A failure on one value is swallowed so the remaining
                                        ' values in the batch are still applied. Log lines already
                                        ' appended for it stay in the builder.
                                        Try

                                            '----- nodeClientHandle -----
                                            tempTagGUID = CStr(ArrayValues(valueItemCount * 5))
                                            ' Slot 0 is the handle used as the dictionary key,
                                            ' slot 1 the value and slot 2 the quality flag. A
                                            ' false flag stores Nothing, which keeps a set-point
                                            ' input counted as missing.
                                            tempTagValueIn = CBool(ArrayValues(valueItemCount * 5 + 2))
                                            If tempTagValueIn = True Then
                                                tempTagValue = ArrayValues(valueItemCount * 5 + 1)
                                            Else
                                                tempTagValue = Nothing
                                            End If

                                            ' Only handles already present as keys are updated, so
                                            ' the set of awaited set-point inputs is fixed by
                                            ' whatever filled the dictionary.
                                            If m_SPInputValues.ContainsKey(tempTagGUID) Then m_SPInputValues(tempTagGUID) = tempTagValue

                                            If m_WaitingForValues Or m_WaitingForFinalValues Then

                                                Dim Tag As ClassSimpleTagWithFieldIndex = Nothing

                                                If m_colTags.ContainsKey(tempTagGUID) Then Tag = CType(m_colTags(tempTagGUID), ClassSimpleTagWithFieldIndex)

                                                ' Tags that have already matched are skipped, except
                                                ' tags with FieldIndex -1, which take every new good
                                                ' value.
                                                If Tag IsNot Nothing AndAlso ((Not Tag.ValueMatched) Or Tag.FieldIndex = -1) Then

                                                    ' Bad-quality or null values leave the tag
                                                    ' untouched, so its ValueIn stays False and the
                                                    ' values-complete check keeps waiting.
                                                    If tempTagValueIn = True AndAlso tempTagValue IsNot Nothing Then

                                                        If m_LogRecipes Then
                                                            sb.AppendLine("")
                                                            sb.AppendLine(tempTagGUID)
                                                            Try
                                                                sb.AppendLine(tempTagValue.ToString)
                                                            Catch ex As Exception
                                                                sb.AppendLine("?")
                                                            End Try

                                                            ' For these four handles the value is logged element
                                                            ' by element as a Single array. If the cast fails,
                                                            ' the exception message is logged instead.
                                                            If tempTagGUID = "FormulaDownload.Array.Value" Or tempTagGUID = "FallPlateDownload.Array.Value" _
                                                               Or tempTagGUID = "MasterControl.Array.Value" Or tempTagGUID = "PIDSettings.Array.Value" Then

                                                                Try
                                                                    Dim FloatArray As Single() = CType(tempTagValue, Single())
                                                                    Dim Count As Integer
                                                                    sb.AppendLine(" Array Length: " & FloatArray.GetLength(0).ToString)
                                                                    For Count = 0 To FloatArray.GetLength(0) - 1
                                                                        sb.AppendLine(Count.ToString & CSVDelimiter & FloatArray(Count).ToString)
                                                                    Next
                                                                Catch ex As Exception
                                                                    sb.AppendLine(" Exception: " & ex.Message)
                                                                End Try
                                                            End If
                                                        End If

                                                        ' TagQuality can only be True at this point because
                                                        ' the enclosing condition already required
                                                        ' tempTagValueIn.
                                                        Tag.TagValue = tempTagValue
                                                        Tag.ValueIn = True
                                                        Tag.TagQuality = tempTagValueIn


                                                        ' FieldIndex -1 means the tag has no database field
                                                        ' to compare against, so any good value counts as
                                                        ' matched.
                                                        If Tag.FieldIndex = -1 Then
                                                            Tag.ValueMatched = True
                                                        Else

                                                            Dim aField As ClassDBField = m_WorkingDBFieldsArray(Tag.FieldIndex)

                                                            ' The deadband applies when either the database
                                                            ' value or the tag value is Double or Single. With a
                                                            ' DB value of 10.0 and deadband 0.5, a tag value of
                                                            ' 10.3 matches, while 10.6 fails because 10.0 is
                                                            ' below 10.1. The bounds are inclusive.
                                                            If m_FloatDeadband > 0 Then
                                                                If aField.ReadValue.GetType Is GetType(Double) Or aField.ReadValue.GetType Is GetType(Single) Or
                                                                Tag.TagValue.GetType Is GetType(Double) Or Tag.TagValue.GetType Is GetType(Single) Then
                                                                    If CDbl(aField.ReadValue) > (CDbl(tempTagValue) + m_FloatDeadband) Or CDbl(aField.ReadValue) < (CDbl(tempTagValue) - m_FloatDeadband) Then
                                                                        If m_LogRecipes Then
                                                                            sb.AppendLine(" Value is not within deadband")
                                                                            sb.AppendLine(" DB Value: " & aField.ReadValue.ToString)
                                                                        End If
                                                                    Else
                                                                        Tag.ValueMatched = True
                                                                    End If
                                                                Else
                                                                    ' Non-float values are compared by their string
                                                                    ' form, so an integer 5 and the string "5" match.
                                                                    If CStr(aField.ReadValue) = CStr(tempTagValue) Then
                                                                        Tag.ValueMatched = True
                                                                    Else
                                                                        If m_LogRecipes Then
                                                                            sb.AppendLine(" Value is not equal")
                                                                            sb.AppendLine(" DB Value: " & aField.ReadValue.ToString)
                                                                        End If
                                                                    End If
                                                                End If
                                                            Else  'NO DEADBAND
                                                                ' Without a deadband, floats must also agree exactly
                                                                ' in string form.
                                                                If CStr(aField.ReadValue) = CStr(tempTagValue) Then
                                                                    Tag.ValueMatched = True
                                                                Else
                                                                    If m_LogRecipes Then
                                                                        sb.AppendLine(" Value is not equal")
                                                                        sb.AppendLine(" DB Value: " & aField.ReadValue.ToString)
                                                                    End If
                                                                End If
                                                            End If

                                                        End If

                                                        If m_LogRecipes Then sb.AppendLine(" ValueMatched: " & Tag.ValueMatched.ToString)

                                                    End If
                                                End If
                                            End If

                                        Catch ex As Exception

                                        End Try

                                    Next
                                End If

                            Next
                        Next
                    End SyncLock
                End SyncLock

                ' The log is written once per pass and only when values were applied in this
                ' block.
                If m_LogRecipes Then OASLogs.LogCustom("Recipe-" & m_Name, sb.ToString)


                ' Any Nothing among the set-point inputs blocks execution. An empty dictionary
                ' counts as complete and starts ExecuteRecipe immediately.
                If m_WaitingForSPValues Then

                    Dim MissingSPValues As Boolean = False

                    SyncLock m_SPInputValues
                        For Each Value As Object In m_SPInputValues.Values
                            If Value Is Nothing Then
                                MissingSPValues = True
                                Exit For
                            End If
                        Next
                    End SyncLock

                    If MissingSPValues = False Then
                        m_WaitingForSPValues = False
                        ExecuteRecipe()
                    End If

                End If

                ' Completion here needs ValueIn on every non-null tag, not a match.
                If m_WaitingForValues Then

                    Dim MissingValues As Boolean = False

                    SyncLock m_colTags
                        ' With no tags there is nothing to wait for, so waiting and completion
                        ' both end here instead of through WriteValues.
                        If m_colTags.Count > 0 Then
                            For Each Item As KeyValuePair(Of String, Object) In m_colTags
                                Dim Tag As ClassSimpleTagWithFieldIndex = CType(Item.Value, ClassSimpleTagWithFieldIndex)
                                If Tag IsNot Nothing Then
                                    If Not Tag.ValueIn Then
                                        MissingValues = True
                                        Exit For
                                    End If
                                End If
                            Next
                        Else
                            m_WaitingForValues = False
                            m_WaitingForCompletion = False
                            ' The client registration is released and continuous tags are flagged
                            ' for setting again when the recipe is not continuous and does not
                            ' keep its DB connection open, or when a reset was requested. And/Or
                            ' here evaluate both sides.
                            If (m_ExecutionType <> ExecutionTypes.Continuous And m_KeepDBConnectionOpen = False) Or m_NeedsClientReset Then
                                m_NeedsContinuousTagsSet = True
                                OASClientTags.RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)
                                m_NeedsClientReset = False
                            End If
                        End If
                    End SyncLock

                    ' Rechecking m_WaitingForValues stops WriteValues from running after the
                    ' empty-collection branch has already cleared the wait.
                    If MissingValues = False AndAlso m_WaitingForValues Then
                        m_WaitingForValues = False
                        WriteValues()
                    End If

                End If

            End If


            ' This check runs even when the value-applying block was skipped, and it requires
            ' every non-null tag to be matched, not merely received.
            If m_WaitingForFinalValues Then

                Dim MissingValues As Boolean = False

                SyncLock m_colTags
                    If m_colTags.Count > 0 Then
                        For Each Item As KeyValuePair(Of String, Object) In m_colTags
                            Dim Tag As ClassSimpleTagWithFieldIndex = CType(Item.Value, ClassSimpleTagWithFieldIndex)
                            If Tag IsNot Nothing Then
                                If Not Tag.ValueMatched Then
                                    MissingValues = True
                                    Exit For
                                End If
                            End If
                        Next
                    Else
                        ' Same shutdown as the empty case above, with the client removal done
                        ' before the flags are set.
                        m_WaitingForFinalValues = False
                        m_WaitingForCompletion = False
                        If (m_ExecutionType <> ExecutionTypes.Continuous And m_KeepDBConnectionOpen = False) Or m_NeedsClientReset Then
                            OASClientTags.RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)
                            m_NeedsContinuousTagsSet = True
                            m_NeedsClientReset = False
                        End If
                    End If

                End SyncLock

                ' Final comparison also requires m_AllValuesWritten. m_CompareFinalValues is not
                ' cleared here, so once set it keeps CheckFinalValues running on later passes
                ' until cleared elsewhere.
                If MissingValues = False AndAlso m_WaitingForFinalValues AndAlso m_AllValuesWritten Then m_CompareFinalValues = True
            End If

            If m_CompareFinalValues Then
                CheckFinalValues()
            End If

            ' After an exception, the next pass that reaches this point logs a single recovery
            ' entry for error 19 and clears the flag.
            If m_SystemError19 Then
                m_SystemError19 = False
                OASLogs.LogSystemError(0, False, "Recipe", m_Name, "CheckForNewRawData", 19, "Main OK", False, False, "")
            End If

        Catch ex As Exception
            ' Sets the flag so the next successful pass logs recovery. Snapshot values not yet
            ' applied when the exception hit are lost, because the queue was already cleared.
            m_SystemError19 = True
            OASLogs.LogSystemErrorWithStack(0, True, "Recipe", m_Name, "CheckForNewRawData", 19, "Main Exception: " & ex.Message, False, False, "", New Diagnostics.StackFrame(0, True))
        End Try


    End Sub


End Class
