' Decides whether a recipe download has finished by reading tag values back and comparing them
' with what was meant to be written, and logs those readbacks. CheckFinalValues first checks whole
' Single arrays against m_VisionaryDataArrays within m_FloatDeadband for OEM recipes with certain
' codes. It then compares each database field's ReadValue with its tags in m_colTags. A
' difference, or a read problem such as bad quality or wrong length, returns without changing the
' waiting flags, and only a full match clears m_WaitingForFinalValues and calls
' SuccessfulDownload. A missing tag or bad database value instead stops the download as failed,
' and m_SystemErrorNN flags latch faults so recovery is logged once.
Partial Public Class ClassRecipe
    Implements System.Runtime.Serialization.ISerializable


    'System Errors


	Private Sub CheckFinalValues()
		' Any exception not caught by an inner handler lands in the outer Catch. That Catch only
		' latches system error 64, and sets no failure flags or error tag on that path.
		Try

			If (m_LogRecipes) Then LogCustom("Recipe-" & m_Name, "CheckFinalValues")


			'Check Visionary Values

			If m_RecipeType = RecipeTypes.OEM Then
				' Each of the three OEM codes verifies whole arrays before the per-field check. A
				' difference beyond m_FloatDeadband in any element returns early, so the generic
				' comparison and SuccessfulDownload are reached only when every array element
				' matches.
				If m_OEMCode = "VisionaryMasterControlParameters" Then
					Dim ScTag As ClassSimpleTagWithFieldIndex = Nothing
					' ContainsKey is tested first so a missing key leaves ScTag Nothing instead of
					' throwing.
					If m_colTags.ContainsKey("MasterControl.Array.Value") Then ScTag = m_colTags("MasterControl.Array.Value")
					' A missing array tag stops the download as failed rather than waiting. The
					' error code written is 8, the same as for missing tags in the generic loop.
					If ScTag Is Nothing Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The MasterControl Array tag was not setup to correctly.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The MasterControl Array tag was not setup to correctly.")
						m_CompareFinalValues = False
						m_WaitingForCompletion = False
						If m_UseTagValueForErrors And Not m_TagForErrors = "" Then
							' Error tag names starting with \\ are written straight through
							' RecipeClientTags; other names go through AddWriteValue.
							If m_TagForErrors.StartsWith("\\") Then
								RecipeClientTags.WriteValues(New String() {m_TagForErrors}, New Object() {8})
							Else
								AddWriteValue(m_TagForErrors, 8)
							End If
						End If
						m_StoppedOnFailure = True
						m_NeedsContinuousTagsSet = True
						Exit Sub
					End If
					Dim TempMasterControlArrayValue() As Single
					Try
						' CType throws if TagValue is not a Single array. That case only logs and
						' returns, like Nothing, wrong length or bad quality below, and it leaves
						' every waiting flag set.
						TempMasterControlArrayValue = CType(ScTag.TagValue, Single())
					Catch ex As Exception
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempMasterControlArrayValues Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempMasterControlArrayValues Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
						Exit Sub
					End Try
					If TempMasterControlArrayValue Is Nothing Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempMasterControlArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempMasterControlArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
						Exit Sub
					End If
					' The required length equals the range the loop below indexes, 0 To 399, so a
					' shorter array cannot go out of range there.
					If TempMasterControlArrayValue.GetLength(0) <> 400 Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempMasterControlArrayValues Array was <> 400 in length.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempMasterControlArrayValues Array was <> 400 in length.")
						Exit Sub
					End If
					If Not ScTag.TagQuality Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempMasterControlArrayValues Array was bad quality.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempMasterControlArrayValues Array was bad quality.")
						Exit Sub
					End If
					For Ssdx As Integer = 0 To 399
						' Tolerance is symmetric. With m_FloatDeadband 0.5 and expected 10.0, a
						' read of 10.4 passes and 10.6 returns. With a deadband of 0, values must
						' be exactly equal.
						If TempMasterControlArrayValue(Ssdx) > m_VisionaryDataArrays.m_VisionaryMasterControlParametersArray(Ssdx) + m_FloatDeadband Or TempMasterControlArrayValue(Ssdx) < m_VisionaryDataArrays.m_VisionaryMasterControlParametersArray(Ssdx) - m_FloatDeadband Then Exit Sub
					Next
				End If

				' Same pattern as the master control block, using the PIDSettings tag and a
				' 900-element array.
				If m_OEMCode = "VisionaryPIDSettings" Then
					Dim ScTag As ClassSimpleTagWithFieldIndex = Nothing
					If m_colTags.ContainsKey("PIDSettings.Array.Value") Then ScTag = m_colTags("PIDSettings.Array.Value")
					If ScTag Is Nothing Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The PIDSettings Array tag was not setup to correctly.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The PIDSettings Array tag was not setup to correctly.")
						m_CompareFinalValues = False
						m_WaitingForCompletion = False
						If m_UseTagValueForErrors And Not m_TagForErrors = "" Then
							If m_TagForErrors.StartsWith("\\") Then
								RecipeClientTags.WriteValues(New String() {m_TagForErrors}, New Object() {8})
							Else
								AddWriteValue(m_TagForErrors, 8)
							End If
						End If
						m_StoppedOnFailure = True
						m_NeedsContinuousTagsSet = True
						Exit Sub
					End If
					Dim TempPIDSettingsArrayValue() As Single
					Try
						TempPIDSettingsArrayValue = CType(ScTag.TagValue, Single())
					Catch ex As Exception
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempPIDSettingsArrayValues Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempPIDSettingsArrayValues Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
						Exit Sub
					End Try
					If TempPIDSettingsArrayValue Is Nothing Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempPIDSettingsArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempPIDSettingsArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
						Exit Sub
					End If
					If TempPIDSettingsArrayValue.GetLength(0) <> 900 Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempPIDSettingsArrayValues Array was <> 900 in length.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempPIDSettingsArrayValues Array was <> 900 in length.")
						Exit Sub
					End If
					If Not ScTag.TagQuality Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempPIDSettingsArrayValues Array was bad quality.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempPIDSettingsArrayValues Array was bad quality.")
						Exit Sub
					End If
					For Ssdx As Integer = 0 To 899
						If TempPIDSettingsArrayValue(Ssdx) > m_VisionaryDataArrays.m_VisionaryPIDSettingsArray(Ssdx) + m_FloatDeadband Or TempPIDSettingsArrayValue(Ssdx) < m_VisionaryDataArrays.m_VisionaryPIDSettingsArray(Ssdx) - m_FloatDeadband Then Exit Sub
					Next
				End If

				' The schedule case needs two arrays to match in turn: first the 167-element
				' FormulaDownload array, then the 7-element FallPlateDownload array.
				If m_OEMCode = "VisionarySchedule" Then
					Dim ScTag As ClassSimpleTagWithFieldIndex = Nothing
					If m_colTags.ContainsKey("FormulaDownload.Array.Value") Then ScTag = m_colTags("FormulaDownload.Array.Value")
					If ScTag Is Nothing Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The FormulaDownload Array tag was not setup to correctly.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The FormulaDownload Array tag was not setup to correctly.")
						m_CompareFinalValues = False
						m_WaitingForCompletion = False
						If m_UseTagValueForErrors And Not m_TagForErrors = "" Then
							If m_TagForErrors.StartsWith("\\") Then
								RecipeClientTags.WriteValues(New String() {m_TagForErrors}, New Object() {8})
							Else
								AddWriteValue(m_TagForErrors, 8)
							End If
						End If
						m_StoppedOnFailure = True
						m_NeedsContinuousTagsSet = True
						Exit Sub
					End If
					Dim TempFormulaDownloadArrayValue() As Single
					Try
						TempFormulaDownloadArrayValue = CType(ScTag.TagValue, Single())
					Catch ex As Exception
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempFormulaDownloadArrayValues Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempFormulaDownloadArrayValues Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
						Exit Sub
					End Try
					If TempFormulaDownloadArrayValue Is Nothing Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempFormulaDownloadArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempFormulaDownloadArrayValues Array tag was not setup correctly from the OPTO OPC Server.")
						Exit Sub
					End If
					If TempFormulaDownloadArrayValue.GetLength(0) <> 167 Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempFormulaDownloadArrayValues Array length was <> 167.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempFormulaDownloadArrayValues Array length was <> 167.")
						Exit Sub
					End If
					If Not ScTag.TagQuality Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The TempFormulaDownloadArrayValues Array has bad data quality.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The TempFormulaDownloadArrayValues Array has bad data quality.")
						Exit Sub
					End If
					For Ssdx As Integer = 0 To 166
						If TempFormulaDownloadArrayValue(Ssdx) > m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray(Ssdx) + m_FloatDeadband Or TempFormulaDownloadArrayValue(Ssdx) < m_VisionaryDataArrays.m_VisionaryFormulaDownloadArray(Ssdx) - m_FloatDeadband Then Exit Sub
					Next
					' ScTag is reset so a missing FallPlateDownload key is seen as Nothing rather
					' than reusing the FormulaDownload tag.
					ScTag = Nothing
					If m_colTags.ContainsKey("FallPlateDownload.Array.Value") Then ScTag = m_colTags("FallPlateDownload.Array.Value")
					If ScTag Is Nothing Then
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The FallPlateDownload Array tag was not setup to correctly.")
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The FallPlateDownload Array tag was not setup to correctly.")
						m_CompareFinalValues = False
						m_WaitingForCompletion = False
						If m_UseTagValueForErrors And Not m_TagForErrors = "" Then
							If m_TagForErrors.StartsWith("\\") Then
								RecipeClientTags.WriteValues(New String() {m_TagForErrors}, New Object() {8})
							Else
								AddWriteValue(m_TagForErrors, 8)
							End If
						End If
						m_StoppedOnFailure = True
						m_NeedsContinuousTagsSet = True
						Exit Sub
					End If
					Dim TempFallPlateDownloadArrayValue() As Single
					Try
						TempFallPlateDownloadArrayValue = CType(ScTag.TagValue, Single())
					Catch ex As Exception
						If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: The FallPlateDownload Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
						If m_LogErrors Then LogError("****  Error: Recipe: Name: " & m_Name & " CheckFinalValues: The FallPlateDownload Array tag was not setup correctly from the OPTO OPC Server. Exception:" & ex.Message)
						Exit Sub
					End Try
					' These three checks return without the logging the other arrays get.
					If TempFallPlateDownloadArrayValue Is Nothing Then Exit Sub
					If TempFallPlateDownloadArrayValue.GetLength(0) <> 7 Then Exit Sub
					If Not ScTag.TagQuality Then Exit Sub
					For Ssdx As Integer = 0 To 6
						If TempFallPlateDownloadArrayValue(Ssdx) > m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray(Ssdx) + m_FloatDeadband Or TempFallPlateDownloadArrayValue(Ssdx) < m_VisionaryDataArrays.m_VisionaryFallPlateDownloadArray(Ssdx) - m_FloatDeadband Then Exit Sub
					Next

				End If
			End If

			' ReadValuesOK starts False and is set True on the first mismatch or comparison
			' exception. True means the download is not confirmed on this call.
			Dim ReadValuesOK As Boolean
			Dim DBField As ClassDBField
			Dim T As String
			Dim TSTag As ClassSimpleTagWithFieldIndex
			' The lock on m_colTags is held across the whole loop. This includes the nested lock
			' on AlarmsToProcessQueue and the RemoveRecipeGUIDFromClient call on failure paths.
			SyncLock m_colTags
				For Each DBField In m_WorkingDBFieldsArray
					' Exit For in the inner tag loop only leaves that loop, so this test ends the
					' outer field loop on its next pass.
					If ReadValuesOK Then Exit For
					If DBField IsNot Nothing Then
						If DBField.Tags IsNot Nothing Then
							If DBField.Tags.GetLength(0) > 0 Then
								' A field with bad read quality or no read value goes to the Else
								' branch. That branch fails the download unless SkipNullDBValues
								' is set.
								If DBField.ReadValueQuality And Not DBField.ReadValue Is Nothing Then
									' Only fields with ArrayIndex -1 or below are compared. Fields
									' with a non-negative ArrayIndex go straight to the error 63
									' reset without any tag check.
									If DBField.ArrayIndex <= -1 Then
										For Each T In DBField.Tags
											' Empty tag names are skipped, so a field whose tags
											' are all empty compares nothing and counts as
											' matched.
											If Not T = "" Then
												TSTag = Nothing
												If m_colTags.ContainsKey(T) Then TSTag = m_colTags(T)
												If TSTag IsNot Nothing Then
													Try
														If TSTag.TagQuality Then
															' With a positive deadband, a numeric compare is
															' used when either side is Double or Single.
															' Otherwise, and whenever the deadband is zero or
															' less, values are compared as strings.
															If m_FloatDeadband > 0 Then
																' Or does not short-circuit, so all four GetType
																' calls run. A Nothing TagValue throws here, and the
																' Catch treats it as a mismatch.
																If DBField.ReadValue.GetType Is GetType(Double) Or DBField.ReadValue.GetType Is GetType(Single) Or TSTag.TagValue.GetType Is GetType(Double) Or TSTag.TagValue.GetType Is GetType(Single) Then
																	' Example: with deadband 0.01, ReadValue 5.0 and tag
																	' 5.005 match. A tag of 5.02 exceeds 5.01 and marks
																	' a mismatch.
																	If CDbl(DBField.ReadValue) > CDbl(TSTag.TagValue) + m_FloatDeadband Or CDbl(DBField.ReadValue) < CDbl(TSTag.TagValue) - m_FloatDeadband Then
																		ReadValuesOK = True
																		Exit For
																	End If
																Else
																	' Integers 3 and 3 match as "3", but an integer 3
																	' against a string "3.0" does not.
																	If CStr(DBField.ReadValue) <> CStr(TSTag.TagValue) Then
																		ReadValuesOK = True
																		Exit For
																	End If
																End If
															Else
																If CStr(DBField.ReadValue) <> CStr(TSTag.TagValue) Then
																	ReadValuesOK = True
																	Exit For
																End If
															End If
														End If
													Catch ex As Exception
														' The log call has its own Try so a failure while
														' building the message cannot escape the handler.
														Try
															LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: Exception occurred when comparing Tag: " & TSTag.TagName & " Exception: " & ex.Message)
														Catch
														End Try
														' A comparison that throws is treated like a
														' mismatch, so the download is not confirmed on this
														' call.
														ReadValuesOK = True
														Exit For
													End Try
													' Clears a latched error 62 and logs its recovery
													' once, after the tag lookups succeed again.
													If m_SystemError62 Then
														m_SystemError62 = False
														LogSystemError(0, False, "Recipe", m_Name, "Check Final Values", 62, "Tag defined.", False, False, "")
													End If
												Else
													' A tag name with no entry in m_colTags fails the
													' download. Error 62 is logged, an alarm is queued,
													' error code 8 is written, and the recipe GUID is
													' removed from the client.
													If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: One or more of the Tags was not setup to write.")
													m_SystemError62 = True
													LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Check Final Values", 62, "One or more of the Tags was not setup to write.", False, False, "", New System.Diagnostics.StackFrame(0, True))
													Dim ATP As ClassAlarmToProcess
													' The alarm time is UTC or local depending on
													' TimeStampIsUTC.
													If TimeStampIsUTC Then
														ATP = New ClassAlarmToProcess(m_Name & "_Recipe_CheckFinalValuesOneOrMoreTagsNotSetup", "System", "System", 0, m_Name & " CheckFinalValues: One or more of the Tags was not setup to write.", True, 0, Date.UtcNow, 0, False, False)
													Else
														ATP = New ClassAlarmToProcess(m_Name & "_Recipe_CheckFinalValuesOneOrMoreTagsNotSetup", "System", "System", 0, m_Name & " CheckFinalValues: One or more of the Tags was not setup to write.", True, 0, Date.Now, 0, False, False)
													End If
													SyncLock AlarmsToProcessQueue
														AlarmsToProcessQueue.Enqueue(ATP)
													End SyncLock

													m_CompareFinalValues = False
													m_WaitingForCompletion = False
													If m_UseTagValueForErrors And Not m_TagForErrors = "" Then
														If m_TagForErrors.StartsWith("\\") Then
															RecipeClientTags.WriteValues(New String() {m_TagForErrors}, New Object() {8})
														Else
															AddWriteValue(m_TagForErrors, 8)
														End If
													End If
													m_StoppedOnFailure = True
													m_NeedsContinuousTagsSet = True
													RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)
													Exit Sub
												End If
											End If
										Next
									End If
									' Reached for every field with good read values, including
									' fields whose tags were not compared. Error 63 therefore
									' clears as soon as one such field is seen.
									If m_SystemError63 Then
										m_SystemError63 = False
										LogSystemError(0, False, "Recipe", m_Name, "Check Final Values", 63, "Database Read Values OK.", False, False, "")
									End If
								Else
									' With SkipNullDBValues set, a bad or missing read value is
									' ignored and the loop moves to the next field.
									If Not SkipNullDBValues Then
										If m_LogRecipes Then LogCustom("Recipe-" & m_Name, "****  Error: CheckFinalValues: One or more Database Read Values is Bad.")
										m_SystemError63 = True
										LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Check Final Values", 63, "One or more Database Read Values is Bad.", False, False, "", New System.Diagnostics.StackFrame(0, True))
										Dim ATP As ClassAlarmToProcess
										If TimeStampIsUTC Then
											ATP = New ClassAlarmToProcess(m_Name & "_Recipe_CheckFinalValuesDBValueQuality", "System", "System", 0, m_Name & " CheckFinalValues: One or more Database Read Values is Bad.", True, 0, Date.UtcNow, 0, False, False)
										Else
											ATP = New ClassAlarmToProcess(m_Name & "_Recipe_CheckFinalValuesDBValueQuality", "System", "System", 0, m_Name & " CheckFinalValues: One or more Database Read Values is Bad.", True, 0, Date.Now, 0, False, False)
										End If
										SyncLock AlarmsToProcessQueue
											AlarmsToProcessQueue.Enqueue(ATP)
										End SyncLock
										m_CompareFinalValues = False
										m_WaitingForCompletion = False
										If m_UseTagValueForErrors And Not m_TagForErrors = "" Then
											If m_TagForErrors.StartsWith("\\") Then
												' Bad database values report code 7, distinct from
												' the code 8 used for missing tags.
												RecipeClientTags.WriteValues(New String() {m_TagForErrors}, New Object() {7})
											Else
												AddWriteValue(m_TagForErrors, 7)
											End If
										End If
										m_StoppedOnFailure = True
										m_NeedsContinuousTagsSet = True
										RemoveRecipeGUIDFromClient(RecipeConnInstanceGUID)
										Exit Sub
									End If
								End If
							End If
						End If
					End If
				Next
			End SyncLock
			' SuccessfulDownload runs only when every array and field check passed, after
			' m_WaitingForFinalValues is cleared.
			If Not ReadValuesOK Then
				m_WaitingForFinalValues = False
				SuccessfulDownload()
			End If
			' Runs even when a mismatch left the download pending, since reaching here only means
			' no exception occurred.
			If m_SystemError64 Then
				m_SystemError64 = False
				LogSystemError(0, False, "Recipe", m_Name, "Check Final Values", 64, "Main OK", False, False, "")
			End If
		Catch ex As Exception
			m_SystemError64 = True
			LogSystemErrorWithStack(0, True, "Recipe", m_Name, "Check Final Values", 64, "Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
		End Try
	End Sub

	''' <summary>
	''' Does nothing unless m_LogRecipes is set. It logs the buffered write entries as one
	''' multi-line entry, then the readback state of each tag.
	''' </summary>
	Private Sub LogAllValuesRead()
		If m_LogRecipes Then
			Try
				Dim SB As New System.Text.StringBuilder
				For Each S As String In m_ValuesWrttenForLogging
					SB.AppendLine(S)
				Next
				If SB.Length > 0 Then LogCustom("Recipe-" & m_Name, SB.ToString)
				' With m_WriteAlwaysWithNoCheck set, readbacks are not reported, so only the
				' written values are logged.
				If m_WriteAlwaysWithNoCheck Then Exit Sub
				Dim T As ClassSimpleTagWithFieldIndex
				SyncLock m_colTags
					For Each T In m_colTags.Values
						' Each tag gets one line, chosen in order: not matched, then bad quality,
						' then its value.
						If Not T.ValueMatched Then
							LogCustom("Recipe-" & m_Name, "****  Error: Value Read from Tag " & T.TagName & " did not report in.")
						ElseIf Not T.TagQuality Then
							LogCustom("Recipe-" & m_Name, "****  Error: Value Read from Tag " & T.TagName & " is bad quality.")
						Else
							' ToString on a Nothing TagValue throws. The per-tag Catch logs that
							' tag and lets the loop continue.
							Try
								LogCustom("Recipe-" & m_Name, "Value Read from Tag " & T.TagName & " = " & T.TagValue.ToString)
							Catch ex As Exception
								LogCustom("Recipe-" & m_Name, "****  Error: Value Read from Tag " & T.TagName & " could not be converted to a string for logging.")
							End Try
						End If
					Next
				End SyncLock
				If m_SystemError65 Then
					m_SystemError65 = False
					LogSystemError(0, False, "Recipe", m_Name, "LogAllValuesRead", 65, "Main OK", False, False, "")
				End If
			Catch ex As Exception
				' Any other failure latches error 65, which is cleared and logged as OK on the
				' next run that completes.
				m_SystemError65 = True
				LogSystemErrorWithStack(0, True, "Recipe", m_Name, "LogAllValuesRead", 65, "Main Exception: " & ex.Message, False, False, "", New System.Diagnostics.StackFrame(0, True))
			End Try
		End If
	End Sub
End Class
