' Tracks a parameter's quality, time stamps, running totals and data source, and keeps
' client-facing tag data in step when quality or source changes. The Quality setter copies the
' flag into m_ActualQuality and an OPC quality code and notifies clients. When the flag actually
' flips, it re-posts the current value through UpdateValue with either a fresh or the last
' recorded time stamp. The ParameterSource setter does most of the coordinating. On a change it
' resets quality for sources that must supply their own data at runtime, queues "Disabled" alarms
' for pending OPC or tag-client failures, and recomputes bitmask and gain/offset use. It then
' re-runs AVG and MOVSUM detection, sets up calc or JSON evaluation, and posts DataSource,
' IsReadOnly and IsWriteOnly tag data for this instance's parameter role.
Imports System.Runtime.Serialization
Partial Class ClassParameter : Implements ISerializable

    'Member variables

	Public Property Quality As Boolean
		Get
			Return m_Quality
		End Get
		Set(value As Boolean)
			' Any exception in the setter is logged when FENREVELLogs.m_LogErrors is on and then
			' swallowed, so callers never see it. Fields assigned before the throw keep their new
			' values.
			Try
				Dim qualityChanged As Boolean = False
				' The change is detected before assigning, so the UpdateValue re-post fires only
				' when the flag really flips. Setting the same value again still refreshes client
				' quality but posts no value.
				If m_Quality <> value Then
					qualityChanged = True
				End If
				m_Quality = value
				m_ActualQuality = value
				' For an OPCItem source the OPC quality code is left as the OPC side set it. For
				' every other source it is derived from the flag: 192 for True, 0 for False.
				If m_ParameterSource <> ParameterSourceType.OPCItem Then
					If m_ActualQuality Then
						m_OPCQuality = 192
					Else
						m_OPCQuality = 0
					End If
				End If
				localQualityClientUpdate()
				If qualityChanged Then
					' Value and file sources have no source-supplied time stamp, so the re-post
					' uses the current clock. Other sources reuse m_LastTimeStamp once one has
					' been recorded (m_LastTimeStampSet) and fall back to the current clock
					' otherwise.
					If m_ParameterSource = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML Then
						Dim valueTime As DateTime
						' ModuleCommon.TimeStampIsUTC chooses between the UTC and the local clock;
						' every time taken in these setters makes the same choice.
						If ModuleCommon.TimeStampIsUTC Then
							valueTime = DateTime.UtcNow
						Else
							valueTime = DateTime.Now
						End If
						' The current value is passed back unchanged together with the new
						' quality, so downstream consumers receive a quality-only update.
						UpdateValue(m_Value, valueTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
					ElseIf m_LastTimeStampSet Then
						UpdateValue(m_Value, m_LastTimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
					Else
						Dim valueTime As DateTime
						If ModuleCommon.TimeStampIsUTC Then
							valueTime = DateTime.UtcNow
						Else
							valueTime = DateTime.Now
						End If
						UpdateValue(m_Value, valueTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
					End If
				End If
			Catch ex As Exception
				If FENREVELLogs.m_LogErrors Then
					FENREVELLogs.LogError("ClassParameter: Quality: Main Exception: " & ex.Message)
				End If
			End Try
		End Set
	End Property

	''' <summary>
	''' Assigned together with Quality by both setters here; it is exposed read-only.
	''' </summary>
	Public ReadOnly Property ActualQuality As Boolean
		Get
			Return m_ActualQuality
		End Get
	End Property

	''' <summary>
	''' The good/bad counters and times below are plain read-only views; nothing in these accessors
	''' changes or resets them.
	''' </summary>
	Public ReadOnly Property Quality_BadCount As Integer
		Get
			Return m_Quality_BadCount
		End Get
	End Property

	Public ReadOnly Property Quality_BadReadCount As Integer
		Get
			Return m_Quality_BadReadCount
		End Get
	End Property

	Public ReadOnly Property Quality_BadTime As Double
		Get
			Return m_Quality_BadTime
		End Get
	End Property

	Public ReadOnly Property Quality_BadWriteCount As Integer
		Get
			Return m_Quality_BadWriteCount
		End Get
	End Property

	Public ReadOnly Property Quality_GoodCount As Integer
		Get
			Return m_Quality_GoodCount
		End Get
	End Property

	Public ReadOnly Property Quality_GoodReadCount As Integer
		Get
			Return m_Quality_GoodReadCount
		End Get
	End Property

	Public ReadOnly Property Quality_GoodTime As Double
		Get
			Return m_Quality_GoodTime
		End Get
	End Property

	Public ReadOnly Property Quality_GoodWriteCount As Integer
		Get
			Return m_Quality_GoodWriteCount
		End Get
	End Property

	''' <summary>
	''' TimeStamp exposes m_LastTimeStamp, the same stamp the Quality and ParameterSource setters
	''' reuse for re-posts when m_LastTimeStampSet is True.
	''' </summary>
	Public ReadOnly Property TimeStamp As DateTime
		Get
			Return m_LastTimeStamp
		End Get
	End Property

	Public ReadOnly Property TimeStampPolled As DateTime
		Get
			Return m_LastTimeStampPolled
		End Get
	End Property

	Public ReadOnly Property PreviousTimeStamp As DateTime
		Get
			Return m_PreviousTimeStamp
		End Get
	End Property

	Public ReadOnly Property PreviousValue As Object
		Get
			Return m_PreviousValue
		End Get
	End Property

	''' <summary>
	''' Every total accessor returns 0 when no m_ParameterTotal is attached, so a caller cannot tell
	''' a missing tracker from a genuine zero.
	''' </summary>
	Public ReadOnly Property Total As Double
		Get
			If m_ParameterTotal Is Nothing Then
				Return 0
			Else
				Return m_ParameterTotal.Total
			End If
		End Get
	End Property

	Public ReadOnly Property TotalPrevious As Double
		Get
			If m_ParameterTotal Is Nothing Then
				Return 0
			Else
				Return m_ParameterTotal.TotalPrevious
			End If
		End Get
	End Property

	Public ReadOnly Property TotalSamples As Integer
		Get
			If m_ParameterTotal Is Nothing Then
				Return 0
			Else
				Return m_ParameterTotal.TotalSamples
			End If
		End Get
	End Property

	Public ReadOnly Property TotalPreviousSamples As Integer
		Get
			If m_ParameterTotal Is Nothing Then
				Return 0
			Else
				Return m_ParameterTotal.TotalPreviousSamples
			End If
		End Get
	End Property

	Public ReadOnly Property TotalAverage As Double
		Get
			If m_ParameterTotal Is Nothing Then
				Return 0
			Else
				Dim average As Double = 0
				' The sample-count guard keeps a Double division by zero from producing NaN. For
				' example, Total 50 over 4 samples gives 12.5, while 0 samples gives 0.
				If m_ParameterTotal.TotalSamples > 0 Then
					average = m_ParameterTotal.Total / m_ParameterTotal.TotalSamples
				End If
				Return average
			End If
		End Get
	End Property

	Public ReadOnly Property TotalPreviousAverage As Double
		Get
			If m_ParameterTotal Is Nothing Then
				Return 0
			Else
				Dim average As Double = 0
				' Same rule for the previous period: TotalPrevious 30 over 3 samples gives 10, and
				' 0 samples gives 0.
				If m_ParameterTotal.TotalPreviousSamples > 0 Then
					average = m_ParameterTotal.TotalPrevious / m_ParameterTotal.TotalPreviousSamples
				End If
				Return average
			End If
		End Get
	End Property

	Public Property TargetQuality As Boolean
		Get
			' Without an m_ParameterTarget the getter reports False and the setter does nothing at
			' all.
			If m_ParameterTarget Is Nothing Then
				Return False
			Else
				Return m_ParameterTarget.m_TargetQuality
			End If
		End Get
		Set(value As Boolean)
			Dim targetQualityChanged As Boolean = False
			If m_ParameterTarget IsNot Nothing Then
				If m_ParameterTarget.m_TargetQuality <> value Then
					targetQualityChanged = True
				End If
				m_ParameterTarget.m_TargetQuality = value
				' Only a real change re-posts the target value, and it always uses the current
				' clock, never a stored time stamp.
				If targetQualityChanged Then
					If ModuleCommon.TimeStampIsUTC Then
						UpdateTargetValue(m_ParameterTarget.m_TargetValue, DateTime.UtcNow, TargetQuality)
					Else
						UpdateTargetValue(m_ParameterTarget.m_TargetValue, DateTime.Now, TargetQuality)
					End If
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' Detects whether a Calc-source expression calls AVG, case-insensitively, and manages the
	''' lifetime of m_AVGTags from that result. A new dictionary is created only on the transition
	''' into AVG mode, so entries already gathered survive repeated calls. On the transition out,
	''' the dictionary is cleared and dropped.
	''' </summary>
	Private Sub CheckIfAVGCalc()
		Dim CalcIsAVGCalc As Boolean = False
		If m_ParameterSource = ParameterSourceType.Calc And m_Calculation <> "" Then
			' The test is on the upper-cased text, so "avg(Tank1)" matches. "AVG(" followed
			' directly or after exactly one space is accepted; two spaces before the bracket are
			' not.
			If (m_Calculation.ToUpper.Contains("AVG") And m_Calculation.ToUpper.Contains("AVG(")) Or (m_Calculation.ToUpper.Contains("AVG") And m_Calculation.ToUpper.Contains("AVG (")) Then
				CalcIsAVGCalc = True
			End If
		End If
		If CalcIsAVGCalc Then
			If IsAVGCalc = False Then
				m_AVGTags = New Dictionary(Of String, Object)
			End If
		Else
			If IsAVGCalc = True Then
				If m_AVGTags IsNot Nothing Then
					m_AVGTags.Clear()
					m_AVGTags = Nothing
				End If
			End If
		End If
		' IsAVGCalc is written last because the branches above compare against its previous value.
		IsAVGCalc = CalcIsAVGCalc
	End Sub
	''' <summary>
	''' Returns the tag names of calc source entries whose quality is False. Entries flagged as the
	''' calc tag itself, and entries that are not ClassClientTagDataForCalcs, are skipped. A missing
	''' or empty collection gives an empty list, never Nothing. Any exception ends the scan silently
	''' and returns the names found so far.
	''' </summary>
	Friend Function GetBadCalcSourceTagNames() As List(Of String)
		Dim badTagNames As List(Of String) = New List(Of String)
		Try
			If colCalcSourceTags IsNot Nothing AndAlso colCalcSourceTags.Count > 0 Then
				Dim calcTagData As ClassClientTagDataForCalcs
				For Each ctd In colCalcSourceTags.Values
					calcTagData = TryCast(ctd, ClassClientTagDataForCalcs)
					If calcTagData IsNot Nothing AndAlso calcTagData.Quality = False AndAlso calcTagData.CalcTagIsOneOfTheSourceTags = False Then
						badTagNames.Add(calcTagData.TagName)
					End If
				Next
			End If
		Catch
		End Try
		Return badTagNames
	End Function
	''' <summary>
	''' Works like CheckIfAVGCalc, but for MOVSUM, MOVMIN and MOVMAX, which share one m_MOVSUMTags
	''' dictionary. Several flags can be True at once. For example, "MOVMIN(a)+MOVMAX(a)" sets
	''' IsMOVSUMCalc, IsMOVMIN and IsMOVMAX, but not IsMOVSUM.
	''' </summary>
	Private Sub CheckIfMOVSUMCalc()
		Dim CalcIsMOVSUMCalc As Boolean = False
		Dim CalcIsMOVSUM As Boolean = False
		Dim CalcIsMOVMIN As Boolean = False
		Dim CalcIsMOVMAX As Boolean = False
		If m_ParameterSource = ParameterSourceType.Calc And m_Calculation <> "" Then
			If (m_Calculation.ToUpper.Contains("MOVSUM") And m_Calculation.ToUpper.Contains("MOVSUM(")) Or (m_Calculation.ToUpper.Contains("MOVSUM") And m_Calculation.ToUpper.Contains("MOVSUM (")) Then
				CalcIsMOVSUMCalc = True
				CalcIsMOVSUM = True
			End If
			If (m_Calculation.ToUpper.Contains("MOVMIN") And m_Calculation.ToUpper.Contains("MOVMIN(")) Or (m_Calculation.ToUpper.Contains("MOVMIN") And m_Calculation.ToUpper.Contains("MOVMIN (")) Then
				CalcIsMOVSUMCalc = True
				CalcIsMOVMIN = True
			End If
			If (m_Calculation.ToUpper.Contains("MOVMAX") And m_Calculation.ToUpper.Contains("MOVMAX(")) Or (m_Calculation.ToUpper.Contains("MOVMAX") And m_Calculation.ToUpper.Contains("MOVMAX (")) Then
				CalcIsMOVSUMCalc = True
				CalcIsMOVMAX = True
			End If
		End If
		If CalcIsMOVSUMCalc Then
			If IsMOVSUMCalc = False Then
				m_MOVSUMTags = New Dictionary(Of String, Object)
			End If
		Else
			If IsMOVSUMCalc = True Then
				If m_MOVSUMTags IsNot Nothing Then
					m_MOVSUMTags.Clear()
					m_MOVSUMTags = Nothing
				End If
			End If
		End If
		' All four flags are overwritten on every call, so a function removed from the expression
		' clears its own flag.
		IsMOVSUMCalc = CalcIsMOVSUMCalc
		IsMOVSUM = CalcIsMOVSUM
		IsMOVMIN = CalcIsMOVMIN
		IsMOVMAX = CalcIsMOVMAX
	End Sub

	''' <summary>
	''' Delegates to the shared test so callers can check either this instance's source or any
	''' source value without an instance.
	''' </summary>
	Friend Function ParameterSourceIsDriverInterface() As Boolean
		Return IsDriverInterfaceSource(m_ParameterSource)
	End Function
	''' <summary>
	''' Only the nineteen sources listed here count as driver interfaces. Value, Tag, OPCItem, Calc,
	''' JSON and the file sources give False.
	''' </summary>
	Friend Shared Function IsDriverInterfaceSource(source As ParameterSourceType) As Boolean
		Return source = ParameterSourceType.Modbus Or source = ParameterSourceType.ABLogix Or source = ParameterSourceType.ABSmart Or source = ParameterSourceType.ABClassic Or
			source = ParameterSourceType.Siemens Or source = ParameterSourceType.Database Or source = ParameterSourceType.MQTT Or source = ParameterSourceType.SparkplugB Or source = ParameterSourceType.Kafka Or source = ParameterSourceType.AWSIoTGateway Or
			source = ParameterSourceType.AzureIoT Or source = ParameterSourceType.CANBus Or source = ParameterSourceType.OPCUA Or source = ParameterSourceType.UDI Or source = ParameterSourceType.MTConnect Or source = ParameterSourceType.GPIO Or source = ParameterSourceType.SNMP Or source = ParameterSourceType.oBIX Or source = ParameterSourceType.BACnet
	End Function
	Public Property UDIType As String
		Get
			Return m_UDIType
		End Get
		Set(value As String)
			m_UDIType = value
		End Set
	End Property

	Public Property ParameterSource As ParameterSourceType
		Get
			Return m_ParameterSource
		End Get
		Set(value As ParameterSourceType)
			' As in the Quality setter, an exception is logged when enabled and swallowed. Steps
			' that already ran stay in effect, so the source may be stored while later client
			' postings are skipped.
			Try
				Dim sourceIsCalc As Boolean = False
				Dim sourceIsJSON As Boolean = False
				Dim sourceChanged As Boolean = False
				' This block runs on a change whose target is Value, or whose current source is a
				' file type. Only when the target is Value and there is no value is it seeded from
				' m_DefaultValue and posted as good at m_CommonTime. Any existing value is then
				' marked good and pushed to clients.
				If (value = ParameterSourceType.Value Or m_ParameterSource = ParameterSourceType.FileBinary Or m_ParameterSource = ParameterSourceType.FileText Or m_ParameterSource = ParameterSourceType.FileXML) AndAlso value <> m_ParameterSource Then
					If m_Value Is Nothing AndAlso value = ParameterSourceType.Value AndAlso m_DefaultValue IsNot Nothing Then
						m_Value = m_DefaultValue
						UpdateValue(m_Value, m_CommonTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
					End If
					If m_Value IsNot Nothing Then
						m_Quality = True
						m_ActualQuality = True
						m_OPCQuality = 192
						localQualityClientUpdate()
					End If
				End If
				' Everything up to the assignment of m_ParameterSource runs only on an actual
				' change, and comparisons with m_ParameterSource inside it still see the old
				' source.
				If value <> m_ParameterSource Then
					sourceChanged = True
					m_PreviousDateTimeValue = -1
					' Tag, OPCItem, Calc and JSON sources must deliver their own data, so while
					' runtime is active they start out bad. The current value is re-posted with
					' that bad quality, using the last recorded time stamp if there is one.
					' Outside runtime, quality is left untouched.
					If (value = ParameterSourceType.Tag Or value = ParameterSourceType.OPCItem Or value = ParameterSourceType.Calc Or value = ParameterSourceType.JSON) AndAlso FENREVELRuntime.m_InRuntime Then
						m_Quality = False
						m_ActualQuality = False
						' The OPC quality code is zeroed unless the old source was OPCItem.
						If m_ParameterSource <> ParameterSourceType.OPCItem Then
							m_OPCQuality = 0
						End If
						localQualityClientUpdate()
						If m_LastTimeStampSet Then
							UpdateValue(m_Value, m_LastTimeStamp, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
						Else
							Dim valueTime As DateTime
							If ModuleCommon.TimeStampIsUTC Then
								valueTime = DateTime.UtcNow
							Else
								valueTime = DateTime.Now
							End If
							UpdateValue(m_Value, valueTime, False, Quality, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
						End If
					End If
					' Leaving a source with a pending OPC failure for Tag, Value, Calc or JSON
					' always clears m_OPCFailure. One "Disabled" alarm is queued only when
					' ModuleCommon.IncludeOPCErrorsInAlarms is on.
					If m_ParameterOPCItem IsNot Nothing AndAlso m_ParameterOPCItem.m_OPCFailure AndAlso (value = ParameterSourceType.Tag Or value = ParameterSourceType.Value Or value = ParameterSourceType.Calc Or value = ParameterSourceType.JSON) Then
						If ModuleCommon.IncludeOPCErrorsInAlarms Then
							Dim alarmToProcess As ClassAlarmToProcess
							Dim alarmValue As Double = 0
							Try
								alarmValue = Convert.ToDouble(m_ValueToUse)
							Catch ex As Exception
							End Try
							Dim alarmTime As DateTime
							If ModuleCommon.TimeStampIsUTC Then
								alarmTime = DateTime.UtcNow
							Else
								alarmTime = DateTime.Now
							End If
							' The alarm key is the tag path plus "_OPC". With
							' ModuleCommon.OEM_ZALDETOR set, the third constructor argument is the
							' tag path; otherwise it is the literal "OPC".
							If ModuleCommon.OEM_ZALDETOR Then
								alarmToProcess = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", m_FullTagPath, 0, m_FullTagPath & " OPC Comm with " & m_ParameterOPCItem.m_OPCItem & " is Disabled", False, alarmValue, alarmTime, 0, False, False)
							Else
								alarmToProcess = New ClassAlarmToProcess(m_FullTagPath & "_OPC", "OPC", "OPC", 0, m_FullTagPath & " OPC Comm with " & m_ParameterOPCItem.m_OPCItem & " is Disabled", False, alarmValue, alarmTime, 0, False, False)
							End If
							' The enqueue happens while holding a lock on the queue object itself,
							' so any other code touching the queue must lock the same object.
							SyncLock FENREVELAlarms.AlarmsToProcessQueue
								FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alarmToProcess)
							End SyncLock
						End If
						m_ParameterOPCItem.m_OPCFailure = False
					End If
					' Same pattern for a pending tag-client failure when moving to OPCItem, Value,
					' Calc or JSON. The alarm is gated by IncludeTagErrorsInAlarms, keyed with
					' "_TagClient", and m_TagClientFailure is cleared either way.
					If m_TagClientFailure AndAlso (value = ParameterSourceType.OPCItem Or value = ParameterSourceType.Value Or value = ParameterSourceType.Calc Or value = ParameterSourceType.JSON) Then
						If ModuleCommon.IncludeTagErrorsInAlarms Then
							Dim alarmToProcess As ClassAlarmToProcess
							Dim alarmValue As Double = 0
							Try
								alarmValue = Convert.ToDouble(m_ValueToUse)
							Catch ex As Exception
							End Try
							Dim alarmTime As DateTime
							If ModuleCommon.TimeStampIsUTC Then
								alarmTime = DateTime.UtcNow
							Else
								alarmTime = DateTime.Now
							End If
							If ModuleCommon.OEM_ZALDETOR Then
								alarmToProcess = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", m_FullTagPath, 0, m_FullTagPath & " Tag Client Comm with " & m_TagClientItem & " is Disabled", False, alarmValue, alarmTime, 0, False, False)
							Else
								alarmToProcess = New ClassAlarmToProcess(m_FullTagPath & "_TagClient", "Tag Client", "Tag Client", 0, m_FullTagPath & " Tag Client Comm with " & m_TagClientItem & " is Disabled", False, alarmValue, alarmTime, 0, False, False)
							End If
							SyncLock FENREVELAlarms.AlarmsToProcessQueue
								FENREVELAlarms.AlarmsToProcessQueue.Enqueue(alarmToProcess)
							End SyncLock
						End If
						m_TagClientFailure = False
					End If
					If value = ParameterSourceType.Calc Then
						sourceIsCalc = True
					End If
					If value = ParameterSourceType.JSON Then
						sourceIsJSON = True
					End If
				End If
				' The new source is stored before the derived settings below, because they read
				' m_ParameterSource.
				m_ParameterSource = value
				If sourceChanged Then
					Dim useBitmask As Boolean = False
					' Bitmasking applies only to integer data types with m_EnableBitmask set and a
					' source other than Value or a file type. It is recomputed only when the
					' source changes.
					If m_EnableBitmask AndAlso (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML) AndAlso
						(m_DataType = DataTypeTypes.IntegerNumber Or m_DataType = DataTypeTypes.LongInteger Or m_DataType = DataTypeTypes.SByteInteger Or m_DataType = DataTypeTypes.ShortInteger Or m_DataType = DataTypeTypes.UIntegerNumber Or m_DataType = DataTypeTypes.ULongInteger Or m_DataType = DataTypeTypes.UShortInteger) Then
						useBitmask = True
					End If
					m_UseBitmask = useBitmask
					Dim useGainOffset As Boolean = False
					Dim gainOffsetChanged As Boolean = False
					' Gain/offset is used when either differs from the identity of gain 1 and
					' offset 0, the data type is numeric or Object, and the source is not Value or
					' a file type. For example, gain 2 and offset 0 on a DoubleFloat Modbus value
					' qualifies, while the same settings on a Value source do not.
					If (m_Gain <> 1 Or m_Offset <> 0) AndAlso (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML) AndAlso
						(m_DataType = DataTypeTypes.DoubleFloat Or m_DataType = DataTypeTypes.IntegerNumber Or m_DataType = DataTypeTypes.LongInteger Or m_DataType = DataTypeTypes.ObjectType Or m_DataType = DataTypeTypes.SByteInteger Or m_DataType = DataTypeTypes.ShortInteger Or m_DataType = DataTypeTypes.SingleFloat Or m_DataType = DataTypeTypes.UIntegerNumber Or m_DataType = DataTypeTypes.ULongInteger Or m_DataType = DataTypeTypes.UShortInteger) Then
						useGainOffset = True
					End If
					If useGainOffset <> m_UseGainOffset Then
						gainOffsetChanged = True
					End If
					m_UseGainOffset = useGainOffset
				End If
				' AVG and MOVSUM detection runs on every assignment, even an unchanged one,
				' because both also depend on m_Calculation.
				CheckIfAVGCalc()
				CheckIfMOVSUMCalc()
				' Calc and JSON setup run only when the source actually changed to that type,
				' after the detection flags above are refreshed.
				If sourceIsCalc Then
					SetupCalc(False)
				End If
				If sourceIsJSON Then
					SetupJSONCalc()
				End If
				' At most one role is posted: the first true role flag, in this order. The tag
				' name is the full tag path plus a role-specific suffix, and CheckForNeedsPosting
				' decides whether that property is posted at all.
				If isValueParam Then
					If CheckForNeedsPosting("DataSource") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DataSource", m_ParameterSource.ToString(), m_CommonTime, True, 192)
					End If
				ElseIf isHighHighParam Then
					If CheckForNeedsPosting("HighHighAlarmDataSource") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmDataSource", m_ParameterSource.ToString(), m_CommonTime, True, 192)
					End If
				ElseIf isHighParam Then
					If CheckForNeedsPosting("HighAlarmDataSource") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmDataSource", m_ParameterSource.ToString(), m_CommonTime, True, 192)
					End If
				ElseIf isLowParam Then
					If CheckForNeedsPosting("LowAlarmDataSource") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmDataSource", m_ParameterSource.ToString(), m_CommonTime, True, 192)
					End If
				ElseIf isLowLowParam Then
					If CheckForNeedsPosting("LowLowAlarmDataSource") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmDataSource", m_ParameterSource.ToString(), m_CommonTime, True, 192)
					End If
				ElseIf isDigitalParam Then
					If CheckForNeedsPosting("DigitalAlarmDataSource") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmDataSource", m_ParameterSource.ToString(), m_CommonTime, True, 192)
					End If
				ElseIf isROCParam Then
					If CheckForNeedsPosting("ROCAlarmDataSource") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmDataSource", m_ParameterSource.ToString(), m_CommonTime, True, 192)
					End If
				End If
				m_CommonTime = m_CommonTime
				' Read-only is reported when m_ReadOnlyValue is set, the source is anything but
				' Value, a file type or OPCItem, or the data type is an array. So a Calc source is
				' reported read-only, while a scalar OPCItem is writable unless flagged.
				If isValueParam Then
					If CheckForNeedsPosting("IsReadOnly") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".IsReadOnly", m_ReadOnlyValue Or (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem) Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 192)
					End If
				ElseIf isHighHighParam Then
					If CheckForNeedsPosting("HighHighAlarmIsReadOnly") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmIsReadOnly", m_ReadOnlyValue Or (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem) Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 192)
					End If
				ElseIf isHighParam Then
					If CheckForNeedsPosting("HighAlarmIsReadOnly") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmIsReadOnly", m_ReadOnlyValue Or (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem) Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 192)
					End If
				ElseIf isLowParam Then
					If CheckForNeedsPosting("LowAlarmIsReadOnly") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmIsReadOnly", m_ReadOnlyValue Or (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem) Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 192)
					End If
				ElseIf isLowLowParam Then
					If CheckForNeedsPosting("LowLowAlarmIsReadOnly") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmIsReadOnly", m_ReadOnlyValue Or (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem) Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 192)
					End If
				ElseIf isDigitalParam Then
					If CheckForNeedsPosting("DigitalAlarmIsReadOnly") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmIsReadOnly", m_ReadOnlyValue Or (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem) Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 192)
					End If
				ElseIf isROCParam Then
					If CheckForNeedsPosting("ROCAlarmIsReadOnly") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmIsReadOnly", m_ReadOnlyValue Or (m_ParameterSource <> ParameterSourceType.Value And m_ParameterSource <> ParameterSourceType.FileBinary And m_ParameterSource <> ParameterSourceType.FileText And m_ParameterSource <> ParameterSourceType.FileXML And m_ParameterSource <> ParameterSourceType.OPCItem) Or (m_DataType = DataTypeTypes.ArrayBool Or m_DataType = DataTypeTypes.ArrayByte Or m_DataType = DataTypeTypes.ArrayDouble Or m_DataType = DataTypeTypes.ArrayInteger Or m_DataType = DataTypeTypes.ArraySingle Or m_DataType = DataTypeTypes.ArrayString), m_CommonTime, True, 192)
					End If
				End If
				' IsWriteOnly is posted only for the value role and is taken straight from
				' m_WriteOnlyValue, independent of the source.
				If isValueParam Then
					If CheckForNeedsPosting("IsWriteOnly") Then
						FENREVELClientTags.UpdateClientTagData(m_FullTagPath & ".IsWriteOnly", m_WriteOnlyValue, m_CommonTime, True, 192)
					End If
				End If
			Catch ex As Exception
				If FENREVELLogs.m_LogErrors Then
					FENREVELLogs.LogError("ClassParameter: ParameterSource: Main Exception: " & ex.Message)
				End If
			End Try
		End Set
	End Property
End Class
