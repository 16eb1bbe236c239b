' Holds one tag: its main Value parameter, up to six optional alarm-limit parameters (high high,
' high, low, low low, digital and rate of change), time-on-and-count parameters and per-limit
' alarm state. Limit parameters start as Nothing and are created on demand by the CheckIf methods
' with fixed default values, and the routines here that read a limit first test it for Nothing.
' The two PerformCheck methods combine the disabled state of Value and each existing limit into
' one flag and post it to clients through Value only when that flag changes. UnAckAlarm clears one
' limit's acknowledged state and, if that limit is enabled, puts a fresh alarm record on the
' shared OASAlarms queue under a lock. Time stamps come from the UTC or the local clock, as chosen
' by ModuleCommon.TimeStampIsUTC.
#Region "Imports"

Imports System
Imports System.Collections.Concurrent
Imports System.Runtime.Serialization


#End Region ' Imports

<Serializable()> _
Partial Friend Class ClassTag
	Implements System.Runtime.Serialization.ISerializable

#Region "Variables"

	''' <summary>
	''' Tag name and dotted parent path, set only by the constructor; wherever the full path is
	''' needed they are joined as ReferencePath.Name, or just Name when the path is empty.
	''' </summary>
	Private m_Name As String
	Private m_ReferencePath As String

	''' <summary>
	''' Main value, created by the constructor; the disabled checks and UnAckAlarm read it without a
	''' Nothing test, so they need construction to have got past creating it.
	''' </summary>
	Public Value As ClassParameter
	''' <summary>
	''' Each limit stays Nothing until it is created (the CheckIf methods do this for the high and
	''' low limits); Nothing means that alarm type is not set up for this tag, and callers can test
	''' it with the Is methods.
	''' </summary>
	Public HighHighAlarmLimit As ClassParameter
	Public HighAlarmLimit As ClassParameter
	Public LowAlarmLimit As ClassParameter
	Public LowLowAlarmLimit As ClassParameter
	Public DigitalAlarmLimit As ClassParameter
	Public ROCAlarmLimit As ClassParameter

	Public ValueTimeOnAndCount As ClassTimeOnAndCountParameter
	Public AlarmHighHighTimeOnAndCount As ClassTimeOnAndCountParameter
	Public AlarmHighTimeOnAndCount As ClassTimeOnAndCountParameter
	Public AlarmLowTimeOnAndCount As ClassTimeOnAndCountParameter
	Public AlarmLowLowTimeOnAndCount As ClassTimeOnAndCountParameter
	Public AlarmDigitalTimeOnAndCount As ClassTimeOnAndCountParameter
	Public AlarmROCTimeOnAndCount As ClassTimeOnAndCountParameter

	''' <summary>
	''' The first seven of these are copied, in order, into every alarm record that UnAckAlarm
	''' builds.
	''' </summary>
	Public AdditionalAlarmLogDataInteger01 As Integer
	Public AdditionalAlarmLogDataInteger02 As Integer
	Public AdditionalAlarmLogDataInteger03 As Integer
	Public AdditionalAlarmLogDataInteger04 As Integer
	Public AdditionalAlarmLogDataInteger05 As Integer
	Public AdditionalAlarmLogDataInteger06 As Integer
	Public AdditionalAlarmLogDataInteger07 As Integer
	Public AdditionalAlarmLogDataInteger08 As Integer

	''' <summary>
	''' Per-limit active flags; UnAckAlarm passes the matching flag into the queued alarm record as
	''' that record's active state.
	''' </summary>
	Private m_HiHiAlarmActive As Boolean = False
	Private m_HiAlarmActive As Boolean = False
	Private m_LoAlarmActive As Boolean = False
	Private m_LoLoAlarmActive As Boolean = False
	Private m_DigAlarmActive As Boolean = False
	Private m_ROCAlarmActive As Boolean = False

	Private m_HiHiEventActive As Boolean = False
	Private m_HiEventActive As Boolean = False
	Private m_LoEventActive As Boolean = False
	Private m_LoLoEventActive As Boolean = False
	Private m_DigEventActive As Boolean = False
	Private m_ROCEventActive As Boolean = False

	''' <summary>
	''' Last alarm text per limit; UnAckAlarm refreshes the matching one from GetAlarmTextToUse just
	''' before queuing, so the record carries the limit's current text.
	''' </summary>
	Private m_HiHiPrevAlarmText As String
	Private m_HiPrevAlarmText As String
	Private m_LoPrevAlarmText As String
	Private m_LoLoPrevAlarmText As String
	Private m_DigPrevAlarmText As String
	Private m_ROCPrevAlarmText As String

	''' <summary>
	''' Rate-of-change state; ResetROCIfNotEnabled always clears the previous-value-set flag and the
	''' in-alarm flag together, never one without the other.
	''' </summary>
	Private m_ROCPreviousValueSet As Boolean = False
	Private m_ROCPreviousValue As Double
	Private m_NextTimeToCheck As Date
	Private m_InROCAlarm As Boolean
	Private m_HiHiLatchReset As Boolean
	Private m_HiLatchReset As Boolean
	Private m_LoLatchReset As Boolean
	Private m_LoLoLatchReset As Boolean
	Private m_DigLatchReset As Boolean
	Private m_ROCLatchReset As Boolean

	''' <summary>
	''' Starts True and is cleared only when the constructor gets past creating Value; an exception
	''' before that point leaves it True.
	''' </summary>
	Private m_WaitOnProcessingAlarms As Boolean = True
	Private m_ProcessedAlarmsOnce As Boolean = False

#End Region ' #Region "Variables"

	''' <summary>
	''' Combined disabled and potentially-disabled flags; the matching Friend times record when each
	''' last changed and start at construction time.
	''' </summary>
	Private m_OneOrMoreAlarmsDisabled As Boolean
	Private m_LastOneOrMoreAlarmsDisabled As Boolean
	Private m_OneOrMoreAlarmsPotentiallyDisabled As Boolean
	Private m_LastOneOrMoreAlarmsPotentiallyDisabled As Boolean
	Friend LastOneOrMoreAlarmsDisabledTime As DateTime
	Friend LastOneOrMoreAlarmsPotentiallyDisabledTime As DateTime

	Friend Function OneOrMoreAlarmsPotentiallyDisabled() As Boolean

		Return m_OneOrMoreAlarmsPotentiallyDisabled

	End Function

	Friend Function OneOrMoreAlarmsDisabled() As Boolean

		Return m_OneOrMoreAlarmsDisabled

	End Function

	''' <summary>
	''' Recomputes whether Value or any existing limit is disabled at localTime. Clients are told
	''' only on a change, and the change is stamped with localTime rather than the clock, so callers
	''' control the time base.
	''' </summary>
	Friend Sub PerformCheckForOneOrMoreAlarmsDisabled(localTime As Date)

		' The previous combined value is kept so the post below happens only when the result
		' differs.
		Dim CurrentOneOrMoreAlarmsDisabled As Boolean = m_OneOrMoreAlarmsDisabled
		Dim LatestOneOrMoreAlarmsDisabled As Boolean = False

		' Value is always checked; each limit counts only if it exists, and any single disabled
		' one makes the result True. With no limits created, the result depends on Value alone.
		If Me.Value.AlarmDisabled(localTime) Then LatestOneOrMoreAlarmsDisabled = True
		If Me.HighHighAlarmLimit IsNot Nothing Then
			If Me.HighHighAlarmLimit.AlarmDisabled(localTime) Then LatestOneOrMoreAlarmsDisabled = True
		End If
		If Me.HighAlarmLimit IsNot Nothing Then
			If Me.HighAlarmLimit.AlarmDisabled(localTime) Then LatestOneOrMoreAlarmsDisabled = True
		End If
		If Me.LowAlarmLimit IsNot Nothing Then
			If Me.LowAlarmLimit.AlarmDisabled(localTime) Then LatestOneOrMoreAlarmsDisabled = True
		End If
		If Me.LowLowAlarmLimit IsNot Nothing Then
			If Me.LowLowAlarmLimit.AlarmDisabled(localTime) Then LatestOneOrMoreAlarmsDisabled = True
		End If
		If Me.DigitalAlarmLimit IsNot Nothing Then
			If Me.DigitalAlarmLimit.AlarmDisabled(localTime) Then LatestOneOrMoreAlarmsDisabled = True
		End If
		If Me.ROCAlarmLimit IsNot Nothing Then
			If Me.ROCAlarmLimit.AlarmDisabled(localTime) Then LatestOneOrMoreAlarmsDisabled = True
		End If

		m_OneOrMoreAlarmsDisabled = LatestOneOrMoreAlarmsDisabled

		' Example: the flag was False and HighAlarmLimit is now disabled, so it becomes True, the
		' time is stored and posted once; a later call that still finds it True posts nothing.
		If CurrentOneOrMoreAlarmsDisabled <> m_OneOrMoreAlarmsDisabled Then
			LastOneOrMoreAlarmsDisabledTime = localTime
			Me.Value.PostClientValueFromTag("OneOrMoreAlarmsDisabled", m_OneOrMoreAlarmsDisabled, Me.LastOneOrMoreAlarmsDisabledTime)
		End If

	End Sub

	''' <summary>
	''' Same combining rule as PerformCheckForOneOrMoreAlarmsDisabled, but using
	''' AlarmPotentiallyDisabled, which takes no time argument.
	''' </summary>
	Friend Sub PerformCheckForOneOrMoreAlarmsPotentiallyDisabled()

		Dim CurrentOneOrMoreAlarmsPotentiallyDisabled As Boolean = m_OneOrMoreAlarmsPotentiallyDisabled
		Dim LatestOneOrMoreAlarmsPotentiallyDisabled As Boolean = False

		If Me.Value.AlarmPotentiallyDisabled() Then LatestOneOrMoreAlarmsPotentiallyDisabled = True
		If Me.HighHighAlarmLimit IsNot Nothing Then
			If Me.HighHighAlarmLimit.AlarmPotentiallyDisabled() Then LatestOneOrMoreAlarmsPotentiallyDisabled = True
		End If
		If Me.HighAlarmLimit IsNot Nothing Then
			If Me.HighAlarmLimit.AlarmPotentiallyDisabled() Then LatestOneOrMoreAlarmsPotentiallyDisabled = True
		End If
		If Me.LowAlarmLimit IsNot Nothing Then
			If Me.LowAlarmLimit.AlarmPotentiallyDisabled() Then LatestOneOrMoreAlarmsPotentiallyDisabled = True
		End If
		If Me.LowLowAlarmLimit IsNot Nothing Then
			If Me.LowLowAlarmLimit.AlarmPotentiallyDisabled() Then LatestOneOrMoreAlarmsPotentiallyDisabled = True
		End If
		If Me.DigitalAlarmLimit IsNot Nothing Then
			If Me.DigitalAlarmLimit.AlarmPotentiallyDisabled() Then LatestOneOrMoreAlarmsPotentiallyDisabled = True
		End If
		If Me.ROCAlarmLimit IsNot Nothing Then
			If Me.ROCAlarmLimit.AlarmPotentiallyDisabled() Then LatestOneOrMoreAlarmsPotentiallyDisabled = True
		End If

		m_OneOrMoreAlarmsPotentiallyDisabled = LatestOneOrMoreAlarmsPotentiallyDisabled

		' Unlike the disabled check, the change time here is read from the clock at the moment of
		' the change, not supplied by the caller.
		If CurrentOneOrMoreAlarmsPotentiallyDisabled <> m_OneOrMoreAlarmsPotentiallyDisabled Then
			If ModuleCommon.TimeStampIsUTC Then
				LastOneOrMoreAlarmsPotentiallyDisabledTime = DateTime.UtcNow
			Else
				LastOneOrMoreAlarmsPotentiallyDisabledTime = DateTime.Now
			End If
			Me.Value.PostClientValueFromTag("OneOrMoreAlarmsPotentiallyDisabled", m_OneOrMoreAlarmsPotentiallyDisabled, Me.LastOneOrMoreAlarmsPotentiallyDisabledTime)
		End If

	End Sub


#Region "Properties"

	Public ReadOnly Property Name() As String
		Get
			Return m_Name
		End Get
	End Property

	Public ReadOnly Property ReferencePath() As String
		Get
			Return m_ReferencePath
		End Get
	End Property

	''' <summary>
	''' Returns the dotted path, e.g. name Pump1 with reference path Area.Line gives
	''' Area.Line.Pump1.
	''' </summary>
	Friend Function FullTagPath() As String

		' In Visual Basic a Nothing string compares equal to "", so a Nothing reference path also
		' yields the bare name.
		If m_ReferencePath = "" Then
			FullTagPath = m_Name
		Else
			FullTagPath = m_ReferencePath & "." & m_Name
		End If

	End Function

#End Region ' #Region "Properties"

#Region "New"

	''' <summary>
	''' Stores name and path, creates only the Value parameter (all limits remain Nothing), and
	''' seeds both change times with the current clock. Any exception is logged and swallowed, so a
	''' failed construction still returns an object, possibly with Value unset.
	''' </summary>
	Public Sub New(TagName As String, ReferencePath As String)

		Try

			m_Name = TagName
			m_ReferencePath = ReferencePath

			Dim BuildFullTagPath As String

			If m_ReferencePath = "" Then
				BuildFullTagPath = m_Name
			Else
				BuildFullTagPath = m_ReferencePath & "." & m_Name
			End If

			Me.Value = New ClassParameter(BuildFullTagPath, "Value", Me)

			Dim PerformanceTime As DateTime
			If ModuleCommon.TimeStampIsUTC = True Then
				PerformanceTime = DateTime.UtcNow
			Else
				PerformanceTime = DateTime.Now
			End If

			LastOneOrMoreAlarmsDisabledTime = PerformanceTime
			LastOneOrMoreAlarmsPotentiallyDisabledTime = PerformanceTime

			'Permit Proper Initialization of Tags Before Enumeration of Tags Can Proceed.
			m_WaitOnProcessingAlarms = False

		Catch ex As Exception
			If OASLogs.m_LogErrors = True Then
				OASLogs.LogError("ClassTag: New: Main Exception: " & ex.Message)
			End If
		End Try

	End Sub


#End Region

#Region "UnAck Alarm"

	''' <summary>
	''' Marks one limit as not acknowledged and, if that limit is enabled, re-queues its alarm so
	''' the alarm is raised again with current text and values. paramTypeToUnAck is compared against
	''' ModuleCommon.AlarmParameterType values.
	''' </summary>
	Friend Sub UnAckAlarm(paramTypeToUnAck As Integer)

		Dim PerformanceTime As DateTime
		If ModuleCommon.TimeStampIsUTC = True Then
			PerformanceTime = DateTime.UtcNow
		Else
			PerformanceTime = DateTime.Now
		End If

		' Leaves early when the requested limit was never created, so the branches below can use
		' it without a Nothing test. A value matching no case passes through and then matches no
		' branch, so nothing happens.
		Select Case paramTypeToUnAck
			Case ModuleCommon.AlarmParameterType.HighHigh
				If Me.HighHighAlarmLimit Is Nothing Then
					Exit Sub
				End If
			Case ModuleCommon.AlarmParameterType.High
				If Me.HighAlarmLimit Is Nothing Then
					Exit Sub
				End If
			Case ModuleCommon.AlarmParameterType.Low
				If Me.LowAlarmLimit Is Nothing Then
					Exit Sub
				End If
			Case ModuleCommon.AlarmParameterType.LowLow
				If Me.LowLowAlarmLimit Is Nothing Then
					Exit Sub
				End If
			Case ModuleCommon.AlarmParameterType.Digital
				If Me.DigitalAlarmLimit Is Nothing Then
					Exit Sub
				End If
			Case ModuleCommon.AlarmParameterType.ROC
				If Me.ROCAlarmLimit Is Nothing Then
					Exit Sub
				End If
		End Select

		Try

			' Inner handler logs the full tag path with the error; the outer one only catches what
			' escapes it.
			Try

				Dim BuildFullTagPath As String

				If m_ReferencePath = "" Then
					BuildFullTagPath = m_Name
				Else
					BuildFullTagPath = m_ReferencePath & "." & m_Name
				End If

				Dim ThisAlarm As ClassAlarmToProcess

				If paramTypeToUnAck = ModuleCommon.AlarmParameterType.HighHigh Then

					' Acknowledged is set to False regardless of AlarmEnable; only an enabled
					' limit also queues an alarm record.
					Me.HighHighAlarmLimit.UpdateAcknowledgedValue(False, PerformanceTime)

					If HighHighAlarmLimit.AlarmEnable = True Then
						m_HiHiPrevAlarmText = HighHighAlarmLimit.GetAlarmTextToUse()
						Dim AlarmLimitINT64Value As Double
						' A limit or tag value that cannot convert to Double is sent as
						' Double.MinValue instead of aborting the un-acknowledge.
						Try
							AlarmLimitINT64Value = CDbl(HighHighAlarmLimit.Value)
						Catch
							AlarmLimitINT64Value = Double.MinValue
						End Try
						Dim ActualValueINT64Value As Double
						Try
							ActualValueINT64Value = CDbl(Me.Value.Value)
						Catch ex As Exception
							ActualValueINT64Value = Double.MinValue
						End Try
						' The record name is the full path plus a type suffix, e.g.
						' Area.Pump1_HiHi; it carries the current active flag, the tag value, this
						' call's time, the limit value and the limit's time offset.
						ThisAlarm = New ClassAlarmToProcess(BuildFullTagPath & "_HiHi", "High High", HighHighAlarmLimit.AlarmGroup, HighHighAlarmLimit.AlarmPriority, m_HiHiPrevAlarmText, HighHighAlarmLimit.Units, m_HiHiAlarmActive, ActualValueINT64Value, PerformanceTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, -123450, m_Name, m_ReferencePath, "HiHi", HighHighAlarmLimit.TimeStampOffsetHours, AlarmLimitINT64Value, HighHighAlarmLimit.Document, "")
						' The shared queue is locked around the enqueue, so this insert is
						' serialized with other code that locks the same object.
						SyncLock OASAlarms.AlarmsToProcessQueue
							OASAlarms.AlarmsToProcessQueue.Enqueue(ThisAlarm)
						End SyncLock
					End If

				End If

				' The High, Low, LowLow, Digital and ROC branches repeat the HighHigh steps with
				' their own limit, text field, active flag and suffix (_Hi, _Lo, _LoLo, _Dig,
				' _ROC); at most one branch runs per call.
				If paramTypeToUnAck = ModuleCommon.AlarmParameterType.High Then

					Me.HighAlarmLimit.UpdateAcknowledgedValue(False, PerformanceTime)

					If HighAlarmLimit.AlarmEnable = True Then
						m_HiPrevAlarmText = HighAlarmLimit.GetAlarmTextToUse()
						Dim AlarmLimitINT64Value As Double
						Try
							AlarmLimitINT64Value = CDbl(HighAlarmLimit.Value)
						Catch
							AlarmLimitINT64Value = Double.MinValue
						End Try
						Dim ActualValueINT64Value As Double
						Try
							ActualValueINT64Value = CDbl(Me.Value.Value)
						Catch ex As Exception
							ActualValueINT64Value = Double.MinValue
						End Try
						ThisAlarm = New ClassAlarmToProcess(BuildFullTagPath & "_Hi", "High", HighAlarmLimit.AlarmGroup, HighAlarmLimit.AlarmPriority, m_HiPrevAlarmText, HighAlarmLimit.Units, m_HiAlarmActive, ActualValueINT64Value, PerformanceTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, -123450, m_Name, m_ReferencePath, "Hi", HighAlarmLimit.TimeStampOffsetHours, AlarmLimitINT64Value, HighAlarmLimit.Document, "")
						SyncLock OASAlarms.AlarmsToProcessQueue
							OASAlarms.AlarmsToProcessQueue.Enqueue(ThisAlarm)
						End SyncLock
					End If

				End If

				If paramTypeToUnAck = ModuleCommon.AlarmParameterType.Low Then

					Me.LowAlarmLimit.UpdateAcknowledgedValue(False, PerformanceTime)

					If LowAlarmLimit.AlarmEnable = True Then
						m_LoPrevAlarmText = LowAlarmLimit.GetAlarmTextToUse()
						Dim AlarmLimitINT64Value As Double
						Try
							AlarmLimitINT64Value = CDbl(LowAlarmLimit.Value)
						Catch
							AlarmLimitINT64Value = Double.MinValue
						End Try
						Dim ActualValueINT64Value As Double
						Try
							ActualValueINT64Value = CDbl(Me.Value.Value)
						Catch ex As Exception
							ActualValueINT64Value = Double.MinValue
						End Try
						ThisAlarm = New ClassAlarmToProcess(BuildFullTagPath & "_Lo", "Low", LowAlarmLimit.AlarmGroup, LowAlarmLimit.AlarmPriority, m_LoPrevAlarmText, LowAlarmLimit.Units, m_LoAlarmActive, ActualValueINT64Value, PerformanceTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, -123450, m_Name, m_ReferencePath, "Lo", LowAlarmLimit.TimeStampOffsetHours, AlarmLimitINT64Value, LowAlarmLimit.Document, "")
						SyncLock OASAlarms.AlarmsToProcessQueue
							OASAlarms.AlarmsToProcessQueue.Enqueue(ThisAlarm)
						End SyncLock
					End If

				End If

				If paramTypeToUnAck = ModuleCommon.AlarmParameterType.LowLow Then

					Me.LowLowAlarmLimit.UpdateAcknowledgedValue(False, PerformanceTime)

					If LowLowAlarmLimit.AlarmEnable = True Then
						m_LoLoPrevAlarmText = LowLowAlarmLimit.GetAlarmTextToUse()
						Dim AlarmLimitINT64Value As Double
						Try
							AlarmLimitINT64Value = CDbl(LowLowAlarmLimit.Value)
						Catch
							AlarmLimitINT64Value = Double.MinValue
						End Try
						Dim ActualValueINT64Value As Double
						Try
							ActualValueINT64Value = CDbl(Me.Value.Value)
						Catch ex As Exception
							ActualValueINT64Value = Double.MinValue
						End Try
						ThisAlarm = New ClassAlarmToProcess(BuildFullTagPath & "_LoLo", "Low Low", LowLowAlarmLimit.AlarmGroup, LowLowAlarmLimit.AlarmPriority, m_LoLoPrevAlarmText, LowLowAlarmLimit.Units, m_LoLoAlarmActive, ActualValueINT64Value, PerformanceTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, -123450, m_Name, m_ReferencePath, "LoLo", LowLowAlarmLimit.TimeStampOffsetHours, AlarmLimitINT64Value, LowLowAlarmLimit.Document, "")
						SyncLock OASAlarms.AlarmsToProcessQueue
							OASAlarms.AlarmsToProcessQueue.Enqueue(ThisAlarm)
						End SyncLock
					End If

				End If

				If paramTypeToUnAck = ModuleCommon.AlarmParameterType.Digital Then

					Me.DigitalAlarmLimit.UpdateAcknowledgedValue(False, PerformanceTime)

					If DigitalAlarmLimit.AlarmEnable = True Then
						m_DigPrevAlarmText = DigitalAlarmLimit.GetAlarmTextToUse()
						Dim AlarmLimitINT64Value As Double
						Try
							AlarmLimitINT64Value = CDbl(DigitalAlarmLimit.Value)
						Catch
							AlarmLimitINT64Value = Double.MinValue
						End Try
						Dim ActualValueINT64Value As Double
						Try
							ActualValueINT64Value = CDbl(Me.Value.Value)
						Catch ex As Exception
							ActualValueINT64Value = Double.MinValue
						End Try
						ThisAlarm = New ClassAlarmToProcess(BuildFullTagPath & "_Dig", "Digital", DigitalAlarmLimit.AlarmGroup, DigitalAlarmLimit.AlarmPriority, m_DigPrevAlarmText, DigitalAlarmLimit.Units, m_DigAlarmActive, ActualValueINT64Value, PerformanceTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, -123450, m_Name, m_ReferencePath, "Dig", DigitalAlarmLimit.TimeStampOffsetHours, AlarmLimitINT64Value, DigitalAlarmLimit.Document, "")
						SyncLock OASAlarms.AlarmsToProcessQueue
							OASAlarms.AlarmsToProcessQueue.Enqueue(ThisAlarm)
						End SyncLock
					End If

				End If

				If paramTypeToUnAck = ModuleCommon.AlarmParameterType.ROC Then

					Me.ROCAlarmLimit.UpdateAcknowledgedValue(False, PerformanceTime)

					If ROCAlarmLimit.AlarmEnable = True Then
						m_ROCPrevAlarmText = ROCAlarmLimit.GetAlarmTextToUse()
						Dim AlarmLimitINT64Value As Double
						Try
							AlarmLimitINT64Value = CDbl(ROCAlarmLimit.Value)
						Catch
							AlarmLimitINT64Value = Double.MinValue
						End Try
						Dim ActualValueINT64Value As Double
						Try
							ActualValueINT64Value = CDbl(Me.Value.Value)
						Catch ex As Exception
							ActualValueINT64Value = Double.MinValue
						End Try
						ThisAlarm = New ClassAlarmToProcess(BuildFullTagPath & "_ROC", "ROC", ROCAlarmLimit.AlarmGroup, ROCAlarmLimit.AlarmPriority, m_ROCPrevAlarmText, ROCAlarmLimit.Units, m_ROCAlarmActive, ActualValueINT64Value, PerformanceTime, 0, False, False, AdditionalAlarmLogDataInteger01, AdditionalAlarmLogDataInteger02, AdditionalAlarmLogDataInteger03, AdditionalAlarmLogDataInteger04, AdditionalAlarmLogDataInteger05, AdditionalAlarmLogDataInteger06, AdditionalAlarmLogDataInteger07, -123450, m_Name, m_ReferencePath, "ROC", ROCAlarmLimit.TimeStampOffsetHours, AlarmLimitINT64Value, ROCAlarmLimit.Document, "")
						SyncLock OASAlarms.AlarmsToProcessQueue
							OASAlarms.AlarmsToProcessQueue.Enqueue(ThisAlarm)
						End SyncLock
					End If

				End If

			Catch ex As System.Exception
				' Logged only when error logging is on; the tag path is built the same way as
				' FullTagPath.
				If OASLogs.m_LogErrors = True Then
					If m_ReferencePath <> "" Then
						OASLogs.LogError("ClassTag: UnAckAlarm: TagName: " & m_ReferencePath & "." & m_Name & " Exception: " & ex.Message)
					Else
						OASLogs.LogError("ClassTag: UnAckAlarm: TagName: " & m_Name & " Exception: " & ex.Message)
					End If
				End If
			End Try

		Catch ex As System.Exception
			If OASLogs.m_LogErrors = True Then
				OASLogs.LogError("ClassTag: UnAckAlarm: Main Exception: " & ex.Message)
			End If
		End Try

	End Sub

#End Region ' #Region "UnAck Alarm"

#Region "ResetROCIfNotEnabled"

	''' <summary>
	''' Clears rate-of-change tracking when there is no ROC limit, when it is disabled, or when
	''' ForceReset is True. An enabled limit keeps its state unless forced, so tracking carries over
	''' between calls.
	''' </summary>
	Friend Sub ResetROCIfNotEnabled(ForceReset As Boolean)

		If Me.ROCAlarmLimit Is Nothing Then
			m_ROCPreviousValueSet = False
			m_InROCAlarm = False
			Exit Sub
		End If

		If Me.ROCAlarmLimit.AlarmEnable = False Then
			m_ROCPreviousValueSet = False
			m_InROCAlarm = False
		Else
			If ForceReset = True Then
				m_ROCPreviousValueSet = False
				m_InROCAlarm = False
			End If
		End If

	End Sub

#End Region ' #Region "ResetROCIfNotEnabled"

#Region "Check Is Limits"

	''' <summary>
	''' The Is functions report only whether a limit parameter has been created, not whether its
	''' alarm is enabled.
	''' </summary>
	Friend Function IsHighHighAlarmLimit() As Boolean

		If Me.HighHighAlarmLimit Is Nothing Then
			IsHighHighAlarmLimit = False
		Else
			IsHighHighAlarmLimit = True
		End If

	End Function

	Friend Function IsHighAlarmLimit() As Boolean

		If Me.HighAlarmLimit Is Nothing Then
			IsHighAlarmLimit = False
		Else
			IsHighAlarmLimit = True
		End If

	End Function

	Friend Function IsLowAlarmLimit() As Boolean

		If Me.LowAlarmLimit Is Nothing Then
			IsLowAlarmLimit = False
		Else
			IsLowAlarmLimit = True
		End If

	End Function

	Friend Function IsLowLowAlarmLimit() As Boolean

		If Me.LowLowAlarmLimit Is Nothing Then
			IsLowLowAlarmLimit = False
		Else
			IsLowLowAlarmLimit = True
		End If

	End Function

	Friend Function IsDigitalAlarmLimit() As Boolean

		If Me.DigitalAlarmLimit Is Nothing Then
			IsDigitalAlarmLimit = False
		Else
			IsDigitalAlarmLimit = True
		End If

	End Function

	Friend Function IsROCAlarmLimit() As Boolean

		If Me.ROCAlarmLimit Is Nothing Then
			IsROCAlarmLimit = False
		Else
			IsROCAlarmLimit = True
		End If

	End Function

#End Region

#Region "Check If Limit"

	''' <summary>
	''' Creates the high high limit on first use with default 100, time-stamped from the clock; if
	''' the limit already exists nothing changes, so it is safe to call repeatedly.
	''' </summary>
	Public Sub CheckIfHighHighAlarmLimit()

		If Me.HighHighAlarmLimit Is Nothing Then

			Dim BuildFullTagPath As String

			If m_ReferencePath = "" Then
				BuildFullTagPath = m_Name
			Else
				BuildFullTagPath = m_ReferencePath & "." & m_Name
			End If

			Me.HighHighAlarmLimit = New ClassParameter(BuildFullTagPath, "HighHighAlarmLimit", Me)

			' Value time and common time are both set to the same instant, chosen by
			' TimeStampIsUTC.
			Dim SetLCT As DateTime
			If ModuleCommon.TimeStampIsUTC = True Then
				SetLCT = DateTime.UtcNow
			Else
				SetLCT = DateTime.Now
			End If
			Me.HighHighAlarmLimit.SetValueTime(SetLCT)
			Me.HighHighAlarmLimit.SetCommonTime(SetLCT)

			' New limits are always doubles; the defaults set here are 100 high high, 80 high, 20
			' low and 0 low low.
			Me.HighHighAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
			Me.HighHighAlarmLimit.Value = 100.0
			' OutOfRange is set to the far end in the limit's direction: Double.MaxValue for the
			' high limits and Double.MinValue for the low ones.
			Me.HighHighAlarmLimit.OutOfRange = Double.MaxValue

			' Called only when a limit was just created, and only after its type, value and
			' out-of-range are set.
			Me.CheckForAlarmLimitClients("HighHighAlarm")

		End If

	End Sub

	''' <summary>
	''' Same as the overload above, but both times come from the caller's ValueTime instead of the
	''' clock.
	''' </summary>
	Public Sub CheckIfHighHighAlarmLimit(ByVal ValueTime As DateTime)

		If Me.HighHighAlarmLimit Is Nothing Then

			Dim BuildFullTagPath As String

			If m_ReferencePath = "" Then
				BuildFullTagPath = m_Name
			Else
				BuildFullTagPath = m_ReferencePath & "." & m_Name
			End If

			Me.HighHighAlarmLimit = New ClassParameter(BuildFullTagPath, "HighHighAlarmLimit", Me)
			Me.HighHighAlarmLimit.SetValueTime(ValueTime)
			Me.HighHighAlarmLimit.SetCommonTime(ValueTime)

			Me.HighHighAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
			Me.HighHighAlarmLimit.Value = 100.0
			Me.HighHighAlarmLimit.OutOfRange = Double.MaxValue

			Me.CheckForAlarmLimitClients("HighHighAlarm")

		End If

	End Sub

	''' <summary>
	''' Creates the high limit on first use with default 80, time-stamped from the clock; does
	''' nothing if it already exists.
	''' </summary>
	Public Sub CheckIfHighAlarmLimit()

		If Me.HighAlarmLimit Is Nothing Then

			Dim BuildFullTagPath As String

			If m_ReferencePath = "" Then
				BuildFullTagPath = m_Name
			Else
				BuildFullTagPath = m_ReferencePath & "." & m_Name
			End If

			Me.HighAlarmLimit = New ClassParameter(BuildFullTagPath, "HighAlarmLimit", Me)

			Dim SetLCT As DateTime
			If ModuleCommon.TimeStampIsUTC = True Then
				SetLCT = DateTime.UtcNow
			Else
				SetLCT = DateTime.Now
			End If
			Me.HighAlarmLimit.SetValueTime(SetLCT)
			Me.HighAlarmLimit.SetCommonTime(SetLCT)

			Me.HighAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
			Me.HighAlarmLimit.Value = 80.0
			Me.HighAlarmLimit.OutOfRange = Double.MaxValue

			Me.CheckForAlarmLimitClients("HighAlarm")

		End If

	End Sub

	''' <summary>
	''' Caller-timed form of CheckIfHighAlarmLimit.
	''' </summary>
	Public Sub CheckIfHighAlarmLimit(ByVal ValueTime As DateTime)

		If Me.HighAlarmLimit Is Nothing Then

			Dim BuildFullTagPath As String

			If m_ReferencePath = "" Then
				BuildFullTagPath = m_Name
			Else
				BuildFullTagPath = m_ReferencePath & "." & m_Name
			End If

			Me.HighAlarmLimit = New ClassParameter(BuildFullTagPath, "HighAlarmLimit", Me)
			Me.HighAlarmLimit.SetValueTime(ValueTime)
			Me.HighAlarmLimit.SetCommonTime(ValueTime)

			Me.HighAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
			Me.HighAlarmLimit.Value = 80.0
			Me.HighAlarmLimit.OutOfRange = Double.MaxValue

			Me.CheckForAlarmLimitClients("HighAlarm")

		End If

	End Sub

	''' <summary>
	''' Creates the low limit on first use with default 20; its OutOfRange is Double.MinValue,
	''' unlike the high limits.
	''' </summary>
	Public Sub CheckIfLowAlarmLimit()

		If Me.LowAlarmLimit Is Nothing Then

			Dim BuildFullTagPath As String

			If m_ReferencePath = "" Then
				BuildFullTagPath = m_Name
			Else
				BuildFullTagPath = m_ReferencePath & "." & m_Name
			End If

			Me.LowAlarmLimit = New ClassParameter(BuildFullTagPath, "LowAlarmLimit", Me)

			Dim SetLCT As DateTime
			If ModuleCommon.TimeStampIsUTC = True Then
				SetLCT = DateTime.UtcNow
			Else
				SetLCT = DateTime.Now
			End If
			Me.LowAlarmLimit.SetValueTime(SetLCT)
			Me.LowAlarmLimit.SetCommonTime(SetLCT)

			Me.LowAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
			Me.LowAlarmLimit.Value = 20.0
			Me.LowAlarmLimit.OutOfRange = Double.MinValue

			Me.CheckForAlarmLimitClients("LowAlarm")

		End If

	End Sub

	''' <summary>
	''' Caller-timed form of CheckIfLowAlarmLimit, using ValueTime for both times.
	''' </summary>
	Public Sub CheckIfLowAlarmLimit(ByVal ValueTime As DateTime)

		If Me.LowAlarmLimit Is Nothing Then

			Dim BuildFullTagPath As String

			If m_ReferencePath = "" Then
				BuildFullTagPath = m_Name
			Else
				BuildFullTagPath = m_ReferencePath & "." & m_Name
			End If

			Me.LowAlarmLimit = New ClassParameter(BuildFullTagPath, "LowAlarmLimit", Me)
			Me.LowAlarmLimit.SetValueTime(ValueTime)
			Me.LowAlarmLimit.SetCommonTime(ValueTime)

			Me.LowAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
			Me.LowAlarmLimit.Value = 20.0
			Me.LowAlarmLimit.OutOfRange = Double.MinValue

			Me.CheckForAlarmLimitClients("LowAlarm")

		End If

	End Sub

	''' <summary>
	''' Creates the low low limit on first use with default 0 and a clock time stamp; does nothing
	''' if it already exists.
	''' </summary>
	Public Sub CheckIfLowLowAlarmLimit()

		If Me.LowLowAlarmLimit Is Nothing Then

			Dim BuildFullTagPath As String

			If m_ReferencePath = "" Then
				BuildFullTagPath = m_Name
			Else
				BuildFullTagPath = m_ReferencePath & "." & m_Name
			End If


			Me.LowLowAlarmLimit = New ClassParameter(BuildFullTagPath, "LowLowAlarmLimit", Me)

			Dim SetLCT As DateTime
			If ModuleCommon.TimeStampIsUTC = True Then
				SetLCT = DateTime.UtcNow
			Else
				SetLCT = DateTime.Now
			End If
			Me.LowLowAlarmLimit.SetValueTime(SetLCT)
			Me.LowLowAlarmLimit.SetCommonTime(SetLCT)

			Me.LowLowAlarmLimit.DataType = ClassParameter.DataTypeTypes.DoubleFloat
			Me.LowLowAlarmLimit.Value = 0.0
			Me.LowLowAlarmLimit.OutOfRange = Double.MinValue

			' Client key LowLowAlarm follows the same naming as the other limits: the limit name
			' without the word Limit.
			Me.CheckForAlarmLimitClients("LowLowAlarm")

		End If

	End Sub

#End Region

End Class
