Imports System.Convert
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports BrilaRel.ParameterMessage
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Bestcode.MathParser
Imports Newtonsoft.Json
Imports BrilaRel.ParameterTargetMessage
Imports BrilaRel.ParameterTotalMessage
Imports FieldAttribute = BrilaRel.ParameterMessage.FieldAttribute
Imports MTConnect
Imports System.Text.RegularExpressions
Imports NormeTra.UaBase
Imports NormeTra.UaClient
Imports System.Net.Mail
Imports System.Web.HttpUtility

<Serializable>
Partial Friend Class ClassParameter
    Implements ISerializable


#Region "Member Variables"
    Private m_DataType As DataTypeTypes 'data type of the parameter (will be cast into DotNet type)

    Private m_ShortTagName As String

    Private m_LastNVQTQuality As Boolean
    Private m_ParameterType As String '(v2.77.x. 12jun2025) used for internal reporting



    Private m_Value As Object 'current parameter value
    Private m_ValueToUse As Object 'value after gain/offset, bitmask

    Private m_BitmaskAsBinaryString As String
    Private m_PreviousBitmaskRawValue As Object

    'HighRange and Low Range are used in the Web Page displays


    Private m_LastAlarmTimeStampSet As Boolean
    Private m_LastAlarmTimeStamp As DateTime
    Private m_LastAlarmTimeStampPolled As DateTime

    Private m_PreviousAlarmTimeStamp As DateTime

    Private m_LastTimeStampSet As Boolean
    Private m_LastTimeStamp As DateTime
    Private m_LastTimeStampPolled As DateTime 'last time stamp retrieved by a polling function

    Private m_PreviousTimeStamp As DateTime
    Private m_PreviousValue As Object
    Private m_SimRandom As Random

    Private m_ParameterOPCItem As ClassParameterOPCItem
    Private m_ParameterModbusTag As ClassParameterModbusTag
    Private m_ParameterCANBusTag As ClassParameterCANBusTag
    Private m_ParameterDriverInterfaceTag As ClassParameterDriverInterfaceTag
    Private m_ParameterABLogixTag As ClassParameterABLogixTag
    Private m_ParameterSiemensTag As ClassParameterSiemensTag


    Private m_ParameterMQTTTag As ClassParameterMQTTTag
    Private m_ParameterAWSIoTGatewayTag As ClassParameterAWSIoTGatewayTag

    Private m_ParameterOPCUATag As ClassParameterOPCUATag
    Private m_ParameterSystemTag As ClassParameterSystemTag
    Private m_ParameterSNMPTag As ClassParameterSNMPTag
    Private m_ParameteroBIXTag As ClassParameteroBIXTag

    ''' <summary>
    ''' (v2.22.3) Object for the BACnet specific parameters
    ''' </summary>

    'Targeted Value Change
    Private m_ParameterTarget As ClassParameterTarget
    'Alarm
    Private m_ParameterAlarm As ClassParameterAlarm

    Private m_ParameterTimeOnAndCount As ClassParameterTimeOnAndCount
    Private m_ParameterTotal As ClassParameterTotal

    Private m_QualityStatsResetByTag As Boolean

    Private m_IsTrendPoint As Boolean


    'calculations

    'stuff
    Private m_PreviousBoolValue As Boolean
    Private m_PreviousBoolValueSet As Boolean

    'these are for Json Structure Mapping
    Private m_JSONStructureFromTag As Boolean
    Private m_KeysAndTags() As String
    Private m_JSON_Keys() As String
    Private m_JSON_Tags() As String
    Private m_JSON_KeyIndexes As Dictionary(Of String, Object)

    'these are used for targeted value change
    Private m_LastTagForSourceOnBadQualityValue As Object
    Private m_LastTagForSourceOnBadQualityValueTimeStamp As DateTime 'time at which the TagForSourceOnBadQuality was set


    Private m_Parser As MathParser
    Private m_SetAlarmTextParser As MathParser

    Private m_JSONSourceTagValues As Dictionary(Of String, Object)
    Private m_JToken As JToken
    Private m_ParentTag As ClassTag

    Private colCalcSourceTags As Dictionary(Of String, Object)
    Private colSetAlarmTextCalcSourceTags As Dictionary(Of String, Object)

    Private m_AVGTags As Dictionary(Of String, Object)
    Private m_MOVSUMTags As Dictionary(Of String, Object)

    ''' <summary>
    ''' (v2.77.x. 21aug2025) contains all the Client Items from the CalcSourceTags for the given parameter
    ''' </summary>
    Private m_ClientItemsHashSet As HashSet(Of String)

    ''' <summary>
    ''' (v2.77.x. 21aug2025) contains all the Client Items from the Json Structure
    ''' </summary>
    Private m_JSONClientItemsHashSet As HashSet(Of String)

    ''' <summary>
    ''' (v2.12.3) only one object to hold all the properties associated with the bitwrite command related to this parameter
    ''' </summary>
    Private localValueForBitWrite As ClassValueForBitWrite

    ''' <summary>
    ''' (v2.77.x. 13jul2025) This is the local time read from the BOJTimeStoreUTC or BOJTimeStore (depending on the
    ''' UseUTCTimeStore property).  This is not UTC or Local Time, as both may not be set.
    ''' </summary>
    Private m_CommonTime As Date

    Private m_ValueTime As Date

    ''' <summary>
    ''' (v2.77.x. 14jul2025) used to determine if the parameter's calculation is an AVG
    ''' </summary>
    Friend IsAVGCalc As Boolean

    Friend IsMOVSUMCalc As Boolean
    Friend IsMOVSUM As Boolean
    Friend IsMOVMIN As Boolean
    Friend IsMOVMAX As Boolean

#End Region


#Region "Properties"


    Private m_Quality_Prev As Boolean
    ''' <summary>
    ''' UTC time of the last quality change, first assessment or reset. All good/bad time spans are
    ''' measured from it.
    ''' </summary>
    Private m_Quality_LastTime As DateTime
    'now as part of Quality Stats (v2.26.1)
    'it is possible that "Good" signals are not "Bad" signals can be polled when "clients" are not present
    'or possibly not even when clients are there.  

    'end of quality stats

    Friend LastInt64ForBitWrite As Long
    Friend LastInt64ForBitWriteReady As Boolean
    Friend LastUInt64ForBitWrite As UInt64
    Friend LastUInt64ForBitWriteReady As Boolean
    Friend UDIProperties As Dictionary(Of String, Object)

    Private Shared ReadOnly s_oBIXTagDefaults As New ClassParameteroBIXTag()

    Friend ReadOnly Property LastTimeStamp As DateTime
        Get
            Return m_LastTimeStamp
        End Get
    End Property

    Friend ReadOnly Property ParameterType As String
        Get
            Return m_ParameterType
        End Get
    End Property

    'TotalExt (v2.34.1)
    Friend Function HasTotal() As Boolean
        If m_ParameterTotal Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Friend Function GetAlarmTextToUse() As String
        If m_ParameterAlarm Is Nothing Then
            Return AlarmTextToUse
        Else
            'm_ParameterAlarm is a class for Parameters with an extension Alarm
            'if the extension is invalid, then the alarm will not be used.
            'it is possible that the SourceValueForAlarmText (in the Calculation if used) is updated
            'but not checked if True/False... the parent tag will update the Alarm based on the calculation
            'but when the SetAlarmText is posted, this method should ensure that the SourceValueForAlarmText is
            'read from the tag.Value tag.
            If m_ParameterAlarm.m_SetAlarmText = SetAlarmTextTypes.Calculation Then
                ' Pushes the parent tag's current Value into the alarm text calculation before
                ' returning, so the text reflects the latest value.
                CalcTagClientValueUpdate(m_FullTagPath & ".Value", ParentTag.Value.Value, ParentTag.Value.TimeStamp, ParentTag.Value.Quality, True, False)
            End If
            Return AlarmTextToUse
        End If
    End Function
#End Region

#Region "Properties for Quality Stats and Read/Write Counts"
    'v2.26.1 need to keep track of last bad quality reason by having the capability to reject
    'spurious bad quality memorandums before posting a bad quality. before this version only inital values
    'were being handled this way.
    Private Sub UpdateReadQuality(ByVal NewQuality As Boolean)
        If isValueParam Then
            Dim HasClients As Boolean = False
            Dim CommonTime As DateTime
            ' CommonTime is assigned only here, and every post below is guarded by HasClients, so
            ' its default value is never sent. Time tracking alone also turns on posting of the
            ' counts.
            If m_QualityValueNeedsPosting Or m_QualityTrackTime Then
                If TimeStampIsUTC Then CommonTime = OASTime.UTCTime Else CommonTime = OASTime.UTCTime.ToLocalTime
                HasClients = True
            End If
            ' Good/bad counts and times change only on transitions. Repeated reads with the same
            ' quality only raise the read counts below.
            If m_Quality_SetOnce Then
                If m_Quality_Prev <> NewQuality Then 'a change in quality has occured
                    Dim CurrentTime As DateTime = OASTime.UTCTime
                    Dim TS As TimeSpan = CurrentTime.Subtract(m_Quality_LastTime)
                    m_Quality_LastTime = CurrentTime
                    If NewQuality Then
                        m_Quality_GoodCount += 1
                        ' Ticks are 100 ns, so dividing by 10,000,000 gives seconds. A bad spell
                        ' of 35,000,000 ticks adds 3.5 to Quality_BadTime. The time is credited to
                        ' the state being left, which is why a change to good adds to BadTime.
                        m_Quality_BadTime += TS.Ticks / 10000000
                        If HasClients Then
                            If CheckForNeedsPosting("Quality_GoodCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodCount", m_Quality_GoodCount, CommonTime, True, CByte(Global.OPCQuality.Good))
                            If CheckForNeedsPosting("Quality_BadTime") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadTime", m_Quality_BadTime, CommonTime, True, CByte(Global.OPCQuality.Good))
                        End If
                    Else
                        m_Quality_BadCount += 1
                        m_Quality_GoodTime += TS.Ticks / 10000000
                        If HasClients Then
                            If CheckForNeedsPosting("Quality_BadCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadCount", m_Quality_BadCount, CommonTime, True, CByte(Global.OPCQuality.Good))
                            If CheckForNeedsPosting("Quality_GoodTime") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodTime", m_Quality_GoodTime, CommonTime, True, CByte(Global.OPCQuality.Good))
                        End If
                    End If
                End If
            Else 'we have the first real assessement of quality for the parameter 
                'this will not happen if default quality is not bad because the "initial value"
                'portion will obtain a quality and there will be a m_Quality_SetOnce
                m_Quality_LastTime = OASTime.UTCTime
                ' The first assessment counts one good or bad event but adds no time, because
                ' there is no earlier state to measure. Timing starts from the m_Quality_LastTime
                ' set just above.
                If NewQuality Then
                    m_Quality_GoodCount += 1
                    If HasClients Then If CheckForNeedsPosting("Quality_GoodCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodCount", m_Quality_GoodCount, CommonTime, True, CByte(Global.OPCQuality.Good))
                Else
                    m_Quality_BadCount += 1
                    If HasClients Then If CheckForNeedsPosting("Quality_BadCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadCount", m_Quality_BadCount, CommonTime, True, CByte(Global.OPCQuality.Good))
                End If
                m_Quality_SetOnce = True
                'there is not change, no need to post time or count
            End If
            'read and write count
            If NewQuality Then
                m_Quality_GoodReadCount += 1
                If HasClients Then If CheckForNeedsPosting("Quality_GoodReadCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodReadCount", m_Quality_GoodReadCount, CommonTime, True, CByte(Global.OPCQuality.Good))
            Else
                m_Quality_BadReadCount += 1
                If HasClients Then If CheckForNeedsPosting("Quality_BadReadCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadReadCount", m_Quality_BadReadCount, CommonTime, True, CByte(Global.OPCQuality.Good))
            End If
            'always update the previous value
            m_Quality_Prev = NewQuality
        End If

    End Sub


    Friend Sub UpdateQualityTime(ByVal newUTCTime As DateTime)
        ' Posts only when time tracking is on and a quality has been seen; before that there is no
        ' start time to measure from.
        If m_QualityTrackTime Then
            If m_Quality_SetOnce Then
                Dim CommonTime As DateTime
                If TimeStampIsUTC Then
                    CommonTime = OASTime.UTCTime
                Else
                    CommonTime = OASTime.UTCTime.ToLocalTime
                End If
                Dim CurrentTime As DateTime = OASTime.UTCTime
                Dim TS As TimeSpan = CurrentTime.Subtract(m_Quality_LastTime)
                Dim TimeDiff As Double = (TS.Ticks / 10000000) 'time as sec
                ' Stored totals are not changed here. The posted figure is the total plus the time
                ' spent in the current state since the last change or reset. Posts are skipped
                ' until at least 1 s has passed since that change.
                If TimeDiff >= 1 Then
                    'm_Quality_Prev contains the previous quality and m_Quality_LastTime contains the time at the previous quality change
                    If m_Quality_Prev Then
                        'last reading is "good"
                        If CheckForNeedsPosting("Quality_GoodTime") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodTime", m_Quality_GoodTime + TimeDiff, CommonTime, True, CByte(Global.OPCQuality.Good))
                    Else
                        If CheckForNeedsPosting("Quality_BadTime") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadTime", m_Quality_BadTime + TimeDiff, CommonTime, True, CByte(Global.OPCQuality.Good))
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Write counts are kept apart from the good/bad event counts and times. They post only when
    ''' m_QualityValueNeedsPosting is set, not for time tracking alone.
    ''' </summary>
    Private Sub UpdateWriteQuality(ByVal NewQuality As Boolean)
        If isValueParam Then
            Dim CommonTime As DateTime

            If NewQuality Then
                m_Quality_GoodWriteCount += 1
                If m_QualityValueNeedsPosting Then
                    If TimeStampIsUTC Then CommonTime = OASTime.UTCTime Else CommonTime = OASTime.UTCTime.ToLocalTime
                    If CheckForNeedsPosting("Quality_GoodWriteCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodWriteCount", m_Quality_GoodWriteCount, CommonTime, True, CByte(Global.OPCQuality.Good))
                End If
            Else
                m_Quality_BadWriteCount += 1
                If m_QualityValueNeedsPosting Then
                    If TimeStampIsUTC Then CommonTime = OASTime.UTCTime Else CommonTime = OASTime.UTCTime.ToLocalTime
                    If CheckForNeedsPosting("Quality_BadWriteCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadWriteCount", m_Quality_BadWriteCount, CommonTime, True, CByte(Global.OPCQuality.Good))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Nothing is reset before the first quality. m_Quality_Prev and m_Quality_SetOnce are left as
    ''' they are, so the next transition measures its time from this reset instant.
    ''' </summary>
    Private Sub ResetQualityStats()
        If m_Quality_SetOnce Then
            m_Quality_LastTime = OASTime.UTCTime
            Dim UpdateClients As Boolean = False
            Dim ResetDateTime As DateTime
            If m_QualityValueNeedsPosting Or m_QualityTrackTime Then
                If TimeStampIsUTC Then ResetDateTime = OASTime.UTCTime Else ResetDateTime = OASTime.UTCTime.ToLocalTime
                UpdateClients = True
            End If

            ' reset good and bad counts, and times
            m_Quality_BadCount = 0
            m_Quality_BadReadCount = 0
            m_Quality_BadTime = 0
            m_Quality_BadWriteCount = 0
            m_Quality_GoodCount = 0
            m_Quality_GoodReadCount = 0
            m_Quality_GoodTime = 0
            m_Quality_GoodWriteCount = 0
            ' Zeros are posted for every statistic so clients stop showing the values from before
            ' the reset.
            If UpdateClients Then
                If CheckForNeedsPosting("Quality_BadCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadCount", m_Quality_BadCount, ResetDateTime, True, CByte(Global.OPCQuality.Good))
                If CheckForNeedsPosting("Quality_BadReadCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadReadCount", m_Quality_BadReadCount, ResetDateTime, True, CByte(Global.OPCQuality.Good))
                If CheckForNeedsPosting("Quality_BadTime") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadTime", m_Quality_BadTime, ResetDateTime, True, CByte(Global.OPCQuality.Good))
                If CheckForNeedsPosting("Quality_BadWriteCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_BadWriteCount", m_Quality_BadWriteCount, ResetDateTime, True, CByte(Global.OPCQuality.Good))
                If CheckForNeedsPosting("Quality_GoodCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodCount", m_Quality_GoodCount, ResetDateTime, True, CByte(Global.OPCQuality.Good))
                If CheckForNeedsPosting("Quality_GoodReadCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodReadCount", m_Quality_GoodReadCount, ResetDateTime, True, CByte(Global.OPCQuality.Good))
                If CheckForNeedsPosting("Quality_GoodTime") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodTime", m_Quality_GoodTime, ResetDateTime, True, CByte(Global.OPCQuality.Good))
                If CheckForNeedsPosting("Quality_GoodWriteCount") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".Quality_GoodWriteCount", m_Quality_GoodWriteCount, ResetDateTime, True, CByte(Global.OPCQuality.Good))
            End If
        End If
    End Sub
#End Region


    Private Sub UpdateAlarmTextToUse(ByVal localString As String)
        AlarmTextToUse = localString

        ' Alarm text is stored for every parameter but posted only for alarm parameters. The flags
        ' are tested in order, and the first one set picks the client tag.
        If Not isValueParam Then
            If isHighHighParam Then
                If CheckForNeedsPosting("HighHighAlarmTextValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighHighAlarmTextValue", AlarmTextToUse, m_CommonTime, True, CByte(Global.OPCQuality.Good))
            ElseIf isHighParam Then
                If CheckForNeedsPosting("HighAlarmTextValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".HighAlarmTextValue", AlarmTextToUse, m_CommonTime, True, CByte(Global.OPCQuality.Good))
            ElseIf isLowParam Then
                If CheckForNeedsPosting("LowAlarmTextValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowAlarmTextValue", AlarmTextToUse, m_CommonTime, True, CByte(Global.OPCQuality.Good))
            ElseIf isLowLowParam Then
                If CheckForNeedsPosting("LowLowAlarmTextValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".LowLowAlarmTextValue", AlarmTextToUse, m_CommonTime, True, CByte(Global.OPCQuality.Good))
            ElseIf isDigitalParam Then
                If CheckForNeedsPosting("DigitalAlarmTextValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".DigitalAlarmTextValue", AlarmTextToUse, m_CommonTime, True, CByte(Global.OPCQuality.Good))
            ElseIf isROCParam Then
                If CheckForNeedsPosting("ROCAlarmTextValue") Then OASClientTags.UpdateClientTagData(m_FullTagPath & ".ROCAlarmTextValue", AlarmTextToUse, m_CommonTime, True, CByte(Global.OPCQuality.Good))
            End If
        End If
    End Sub


    Friend Function IsAlarmEnabled(ByVal localDateTime As DateTime) As Boolean
        'if isAlarmDisabled is true the Alarm is disabled, false the alarm is enabled
        If isValueParam = False Then
            If LastAlarmEnableWithTagSet Then
                If Not LastAlarmEnableWithTag Then Return False
            Else
                If AlarmEnable = False Then Return False
            End If
        End If

        ' With no range configured, the alarm is enabled whenever the enable check above has
        ' passed.
        If (DailyTimeRangeDisable = False And DateRangeDisable = False) Then Return True

        If DateRangeDisable Then
            ' Both bounds are exclusive, so at exactly DateRangeDisableStart or
            ' DateRangeDisableEnd the alarm stays enabled. Outside the range, evaluation falls
            ' through to the daily check.
            If (DateRangeDisableStart < localDateTime And DateRangeDisableEnd > localDateTime) Then Return False
        End If

        'Daily time range
        If DailyTimeRangeDisable Then
            Dim iHour As Integer = localDateTime.Hour
            Dim iMin As Integer = localDateTime.Minute
            'Disable Start/End range
            If DailyTimeRangeDisableStartHour <= DailyTimeRangeDisableEndHour Then
                If iHour < DailyTimeRangeDisableStartHour Then Return True
                If iHour > DailyTimeRangeDisableEndHour Then Return True
                If iHour = DailyTimeRangeDisableStartHour Then
                    If iMin < DailyTimeRangeDisableStartMinute Then Return True
                    If iHour >= DailyTimeRangeDisableEndHour Then
                        'last hour, return if after end
                        If iMin > DailyTimeRangeDisableEndMinute Then Return True
                    End If
                Else
                    'not the start hour
                    If iHour >= DailyTimeRangeDisableEndHour Then
                        'last hour, return if after end
                        If iMin > DailyTimeRangeDisableEndMinute Then Return True
                    End If
                End If
                Return False
            Else
                'paramter disable start hour starts before midnight
                'special logic to handle disable start/end range
                If iHour < DailyTimeRangeDisableStartHour Then
                    If iHour > DailyTimeRangeDisableEndHour Then Return True
                End If
                If iHour = DailyTimeRangeDisableStartHour Then
                    If iMin < DailyTimeRangeDisableStartMinute Then Return True
                    Return False
                Else
                    If iHour > DailyTimeRangeDisableStartHour Then Return False
                    If iHour < DailyTimeRangeDisableEndHour Then Return False
                    If iMin <= DailyTimeRangeDisableEndMinute Then Return False
                End If
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' True only means a range is configured, not that the alarm is disabled now; AlarmDisabled
    ''' decides that for a given time.
    ''' </summary>
    Friend Function AlarmPotentiallyDisabled() As Boolean
        If DailyTimeRangeDisable Or DateRangeDisable Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Mirrors the range checks in IsAlarmEnabled with inverted results, so the two must change
    ''' together. True means disabled.
    ''' </summary>
    Friend Function AlarmDisabled(ByVal localDateTime As DateTime) As Boolean
        'if isAlarmDisabled is true the Alarm is disabled, false the alarm is enabled

        'NOTE: when this is called AlarmEnable/LastEnableWithTag have already been checked for
        'enabling the alarm.  This proceedure only evaluates when these values would disable
        'the alarm.
        If (DailyTimeRangeDisable = False And DateRangeDisable = False) Then Return False

        If DateRangeDisable Then
            If (DateRangeDisableStart < localDateTime And DateRangeDisableEnd > localDateTime) Then Return True
        End If

        'Daily time range
        If DailyTimeRangeDisable Then
            Dim iHour As Integer = localDateTime.Hour
            Dim iMin As Integer = localDateTime.Minute
            'Disable Start/End range
            If DailyTimeRangeDisableStartHour <= DailyTimeRangeDisableEndHour Then
                If iHour < DailyTimeRangeDisableStartHour Then Return False
                If iHour > DailyTimeRangeDisableEndHour Then Return False
                If iHour = DailyTimeRangeDisableStartHour Then
                    If iMin < DailyTimeRangeDisableStartMinute Then Return False
                    If iHour >= DailyTimeRangeDisableEndHour Then
                        'last hour, return if after end
                        If iMin > DailyTimeRangeDisableEndMinute Then Return False
                    End If
                Else
                    'not the start hour
                    If iHour >= DailyTimeRangeDisableEndHour Then
                        'last hour, return if after end
                        If iMin > DailyTimeRangeDisableEndMinute Then Return False
                    End If
                End If
                Return True
            Else
                'paramter disable start hour starts before midnight
                'special logic to handle disable start/end range
                If iHour < DailyTimeRangeDisableStartHour Then
                    If iHour > DailyTimeRangeDisableEndHour Then Return False
                End If
                If iHour = DailyTimeRangeDisableStartHour Then
                    If iMin < DailyTimeRangeDisableStartMinute Then Return False
                    Return True
                Else
                    If iHour > DailyTimeRangeDisableStartHour Then Return True
                    If iHour < DailyTimeRangeDisableEndHour Then Return True
                    If iMin <= DailyTimeRangeDisableEndMinute Then Return True
                End If
            End If
        End If

        Return False
    End Function
#Region "Simulation"

    Friend Sub UpdateSimulationValue(ByVal CurrentTime As Date)
        If m_ParameterSource = ParameterSourceType.Simulation Then
            ' Simulated data has no failure path of its own. The parameter's quality is therefore
            ' forced good and posted to clients only on the first call. Per-sample read quality
            ' still follows the bitmask result below.
            m_ActualQuality = True 'this is always good
            m_OPCQuality = CByte(Global.OPCQuality.Good)
            If m_QualityPostedAsGood = False Then
                m_QualityPostedAsGood = True 'only need to post value once as "good"
                localQualityClientUpdate()
            End If
            Dim SimTime As TimeSpan = CurrentTime.Subtract(m_PreviousSimTime)
            ' Twice the rate in ticks, at 10,000,000 ticks per second. For a 0.5 s rate this is
            ' 10,000,000. Only Toggle uses it.
            Dim SimRateTicks As Long = CLng(m_SimulationRate * 20000000)
            If m_SimulationType = SimulationTypes.Random Then
                ' The generator is created once and then reused, so repeated calls continue one
                ' sequence instead of reseeding. It is created only when the type is Random.
                If m_SimRandomReady = False Then
                    m_SimRandomReady = True
                    m_SimRandom = New Random
                End If
            End If
            'm_PreviousSimTime is the previous update time for the last "simulated" value
            If (m_PreviousSimType <> m_SimulationType) Or (m_PreviousSimRate <> m_SimulationRate) Then
                'the simualtion parameters have changed
                'the m_PreviousSimTime is the time associated the update time for the last simulated value
                'simulation parameters have changed, reinitialize the simulation time
                'and simulation type
                m_PreviousSimTime = GetBaseDate(CurrentTime, m_SimulationRate)
                ' Recording the type and rate here is what stops this restart from repeating on
                ' every later call.
                m_PreviousSimType = m_SimulationType
                m_PreviousSimRate = m_SimulationRate
            Else
                ' A negative SimTime means the next-due time is still ahead of CurrentTime. Up to
                ' one period ahead is normal between samples. Anything further, such as after the
                ' clock is moved back, restarts the schedule.
                If SimTime.TotalSeconds < -m_SimulationRate Then
                    'simulated value has been a large time in the future, reset it
                    m_PreviousSimTime = GetBaseDate(CurrentTime, m_SimulationRate)
                    m_PreviousSimType = m_SimulationType
                    m_PreviousSimRate = m_SimulationRate
                Else
                    ' Staleness limit before the schedule is restarted: 10 s when the rate is
                    ' under 5 s, otherwise three periods. With a 10 s rate, a 30 s gap is
                    ' backfilled sample by sample, while a 31 s gap restarts from GetBaseDate
                    ' instead of replaying every missed sample.
                    If m_SimulationRate < 5 Then
                        ' 2x the rate as a limit
                        If SimTime.TotalSeconds > 10 Then
                            'simulated value has been stale for too long a period of time, reset it
                            m_PreviousSimTime = GetBaseDate(CurrentTime, m_SimulationRate)
                            m_PreviousSimType = m_SimulationType
                            m_PreviousSimRate = m_SimulationRate
                        End If
                    ElseIf SimTime.TotalSeconds > (m_SimulationRate * 3) Then
                        'simulated value has been stale for too long a period of time, reset it
                        m_PreviousSimTime = GetBaseDate(CurrentTime, m_SimulationRate)
                        m_PreviousSimType = m_SimulationType
                        m_PreviousSimRate = m_SimulationRate
                    End If
                End If
            End If

            ' Catch-up loop. One sample is emitted for each m_SimulationRate seconds until the
            ' next-due time passes CurrentTime. Each sample is stamped with its own
            ' m_PreviousSimTime, not CurrentTime. A call arriving 3 s late at a 1 s rate therefore
            ' emits three samples, and each one also counts one read in the quality stats.
            Do While m_PreviousSimTime < CurrentTime
                'for ramp and sine this needs to be in seconds and ms with respect to the hour. I'm going to 
                'keep the one hour cycle, but have the sample rate set the number of samples used throughout the hour
                Dim SimValue As Double '(v2.02) changed longs to double and integer to double so that 1.0 intervals can be returned
                Select Case m_SimulationType
                    Case SimulationTypes.Ramp
                        ' The ramp cycle is 100 x rate seconds of DateTime ticks, split into
                        ' rate-second steps, so values run 0 to 99. With a 2 s rate the ramp
                        ' repeats every 200 s. Convert.ToInt32 rounds, so a step position of 99.5
                        ' or more gives 100.
                        SimValue = Convert.ToInt32((m_PreviousSimTime.Ticks Mod (1000000000.0 * m_SimulationRate)) / (10000000.0 * m_SimulationRate))
                    Case SimulationTypes.Random
                        SimValue = m_SimRandom.Next(101) 'returns value from 0 to 100
                    ' The phase runs from -pi to pi over each wall-clock minute whatever the rate.
                    ' 600,000,000 ticks are 60 s, and whole minutes are exact multiples of that.
                    ' So seconds 0 and 30 give 0, second 15 gives -1 and second 45 gives +1.
                    Case SimulationTypes.Sine
                        'range from -1 to 1 per minute
                        SimValue = Math.Sin(Math.PI * (((m_PreviousSimTime.Ticks Mod 600000000L) / 600000000.0 * 2) - 1))
                    ' SimRateTicks spans two periods. With a 1 s rate, a sample at an exact
                    ' multiple of 2 s of ticks is 0 and any other sample is 1. Which samples land
                    ' on the multiple depends on the time GetBaseDate starts from.
                    Case SimulationTypes.Toggle
                        'resolves to a value of 0 or 1 depending on m_SimulationRate
                        'even though the time is a date only the number modulues is used
                        If (m_PreviousSimTime.Ticks Mod SimRateTicks) > 0 Then
                            SimValue = 1
                        Else
                            SimValue = 0
                        End If
                End Select

                'CHK bitmask
                Dim SampleOK As Boolean = True

                If m_UseBitmask Then
                    ' An invalid bitmask string makes every simulated sample bad for as long as
                    ' m_UseBitmask is set.
                    If m_BitmaskAsUInt64IsValid Then
                        'Process bitmask
                        m_PreviousBitmaskRawValue = SimValue
                        If m_BitmaskCompress Then
                            If m_BitmaskAsBinaryString.Length > 0 Then
                                'Compress raw value according to the bits active in m_Bitmask
                                Try
                                    ' Math.Floor drops the fraction. A negative value yields its
                                    ' 64-bit two's-complement bit string, so a Sine sample of -0.5
                                    ' becomes -1, which is all ones and keeps every masked bit.
                                    Dim SimText As String = Convert.ToString(Convert.ToInt64(Math.Floor(SimValue)), 2)
                                    Dim CompressedText As String
                                    Dim BalanceLength As Integer
                                    Dim SimTextArray() As Char
                                    Dim BitmaskAsBinaryTextArray() As Char
                                    Dim CompressedTextStringBuilder As New StringBuilder
                                    'equalize both strings
                                    CompressedText = m_BitmaskAsBinaryString
                                    ' Both strings are right-aligned. Value bits above the mask
                                    ' length are dropped. Mask bits above the value's highest set
                                    ' bit are dropped too, so they act as zero.
                                    If SimText.Length > CompressedText.Length Then
                                        BalanceLength = SimText.Length - CompressedText.Length
                                        SimText = SimText.Remove(0, BalanceLength)
                                    ElseIf SimText.Length < CompressedText.Length Then
                                        BalanceLength = CompressedText.Length - SimText.Length
                                        CompressedText = CompressedText.Remove(0, BalanceLength)
                                    End If
                                    SimTextArray = SimText.ToCharArray
                                    BitmaskAsBinaryTextArray = CompressedText.ToCharArray

                                    ' Only the value bits at positions where the mask holds a 1
                                    ' are kept, in order. Value 13 (1101) with mask 1010 keeps 1
                                    ' and 0, giving binary 10, which is 2.
                                    For ixArray As Integer = 0 To BitmaskAsBinaryTextArray.Length - 1
                                        If BitmaskAsBinaryTextArray(ixArray) = "1" Then
                                            CompressedTextStringBuilder.Append(SimTextArray(ixArray))
                                        End If
                                    Next
                                    ' When no mask position survives the trimming there is nothing
                                    ' to convert, and the result is 0 rather than a parse failure.
                                    If CompressedTextStringBuilder.Length > 0 Then
                                        SimValue = Convert.ToInt64(CompressedTextStringBuilder.ToString, 2)
                                    Else
                                        SimValue = 0
                                    End If
                                Catch ex As Exception
                                    ' Any conversion failure, such as a value outside the Int64
                                    ' range, marks only this sample bad; the loop continues with
                                    ' the next one.
                                    SampleOK = False
                                End Try
                            Else
                                'no bits active in bitmask
                                SimValue = 0
                            End If
                        Else
                            'Just bitwise-and value with the bitmask
                            Try
                                ' Convert.ToUInt64 throws on a negative number. So in this mode
                                ' any negative simulated value, such as a Sine sample below zero,
                                ' makes the sample bad. Compress mode keeps negative values.
                                SimValue = Convert.ToUInt64(Math.Floor(SimValue)) And m_BitmaskAsUInt64
                            Catch ex As Exception
                                SampleOK = False
                            End Try
                        End If
                        m_PreviousBitmaskUpdate = True
                    Else
                        'Cannot use bitmask, invalid string
                        SampleOK = False
                    End If
                End If

                'chk sample to avoid casting error when applying gain/offset
                If SampleOK Then
                    If m_UseGainOffset Then
                        ' Gain and offset apply after the bitmask. A masked value of 2 with gain
                        ' 10 and offset 5 becomes 25; reversing the order would mask the scaled
                        ' value instead.
                        SimValue = ((SimValue) * m_Gain) + m_Offset
                        m_PreviousGainOffsetUpdate = True
                    End If
                    UpdateValue(SimValue, m_PreviousSimTime, False, True, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                Else
                    'in case of casting error for gain/offset or bitwise value with bitmask
                    UpdateValue(Nothing, m_PreviousSimTime, False, False, UpdateValueTypes.FromOther, False, Nothing, False, 0, "", False)
                End If

                'read quality
                UpdateReadQuality(SampleOK)

                ' The schedule advances from the scheduled time, not from CurrentTime, so late
                ' calls do not shift the sample grid.
                m_PreviousSimTime = m_PreviousSimTime.AddSeconds(m_SimulationRate)
            Loop
        End If
    End Sub


    Private Function GetSimValue(ByVal SampleTime As DateTime) As Double

    End Function
#End Region 'Simulation

End Class
